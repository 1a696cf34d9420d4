Imports System.Windows.Forms

Friend Class DeveloperLicense
    Friend Shared ReadOnly Property AuthorPublicKey() As String
        Get
            Return ("<RSAKeyValue><Modulus>2HimHDxUJYilJKXXkI3OYFFhZ27QGcg+Jn/GzBIqvBJ/x8Czei/GGHCE0OXwDxL7IEpHCpKQxuQgjBU1uxa7wZA0UDq0B8/J2a+8GzYGPU42yxRX3zI6VtDNdNpaBCbocIw9KzxcJwI5WHWP8uzw2N9QB6qP1zQKSnNAujxDUDOCA8k4L2djtoZUrfH0MeJxbql+sni/B5Lc4ewVV12Y5hOPuRxsKqbKeXf8EAytDy/MH/OgrYfKZ+ml4raAiEi7VyYzyO4kla4AX+8B8zGPjuQzu98DgG9a0DpW+/ZJC0CiSZyDwrVsfZbo5wH4SnDJwampFcr6Q7V1kYW14bT7sbMSIoXAZ0PLT2LybiBVbtlMJi5Tu1Wq4X2NBtSf+MA784+1gQo4Sk7dgC3N24QYQ9po6t8WGCnl8OMI9X5Ore5Ms7EtGa02EndMOUSGXyhexOm3JKNDqPlDvVt7bgHBo6Ufv/Sa+Z7FVGYHS53Gc+T4p5K3ge87qOPH3r2hKv9gXX8fMoGWAf23DfeMb3eN7g65LHZ4vbGfF5A33RvnRaJks/pzQ1Q+DoSZpKSBoopl5WI276WfcFqLlR1Ywxv4Fr6FXrqZSFocPz3dBYbLYjp2hvvFyMQHAhRoZaGz6i2OSTkBbwGBgJdeZ7bFwOHEzF7ybbWF7DL7YCCUTO0ppt8=</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>")
        End Get
    End Property

    Friend Shared ReadOnly Property RegDir() As String
        Get
            Return ("HKEY_CURRENT_USER\Software\Telbeza\Licensing")
        End Get
    End Property


    Friend Shared Function ValidateDeveloperLicense() As Boolean
        'this function verifies that a developer has enough license to use the library.  just because an end user cannot replace the original trial key
        'after a few days doesn't mean that the developer should then have to pay in order to continue developing, so this function makes sure the developer
        'has a license.
        Dim vkey As New LicenseVerification(AuthorPublicKey)
        If vkey.VerifyLicenseFile(Application.StartupPath & "\" & "DeveloperSubscription.dat") = True Then
            Return (True)
        Else
            Return (False)
        End If
    End Function

End Class
