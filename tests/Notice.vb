Imports System.Windows.Forms

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

Friend Module Notice
    'Runs a verifying call while a timer on this thread clicks OK on the developer-licence
    'notice, as a user does. Returns how many times the notice was found open.
    Function Dismissed(ByVal verifyingCall As Action) As Integer
        Dim count As Integer = 0
        Using timer As New Timer With {.Interval = 100}
            AddHandler timer.Tick, Sub()
                                       For Each demo As frmDemo In Application.OpenForms.OfType(Of frmDemo)().ToList()
                                           count += 1
                                           demo.AcceptButton.PerformClick()
                                       Next
                                   End Sub
            timer.Start()
            verifyingCall()
        End Using
        Return count
    End Function
End Module
