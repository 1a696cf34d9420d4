Imports System.Net.NetworkInformation

Public Class HardwareID

    Public Shared ReadOnly Property ActualHardwareID() As String
        Get
            'this machine's name and the physical addresses of its network adapters, hashed
            Dim addresses As New List(Of String)
            For Each adapter As NetworkInterface In NetworkInterface.GetAllNetworkInterfaces
                Dim address As String = adapter.GetPhysicalAddress.ToString
                ' Adapters reporting an empty address are skipped, so they add no extra separator
                ' to the joined string.
                If address <> String.Empty Then addresses.Add(address)
            Next
            ' Sorting makes the ID independent of adapter enumeration order, so the same machine
            ' gives the same hash on every run.
            addresses.Sort()
            Dim sh1 As New SHA1
            Return sh1.hashOfString(Environment.MachineName & "|" & String.Join("|", addresses))
        End Get
    End Property

End Class
