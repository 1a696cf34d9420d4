Imports System

Public Class VersionInfo

    ''' <summary>
    ''' Both properties read My.Application.Info.Version, so the shared and instance forms always
    ''' return the same value.
    ''' </summary>
    Public Shared ReadOnly Property AssemblyVersion() As Version
        <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)>
        Get
            Return My.Application.Info.Version
        End Get
    End Property

    ''' <summary>
    ''' Instance access to the same version, for callers holding a VersionInfo object.
    ''' </summary>
    Public ReadOnly Property iAssemblyVersion() As Version
        <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)>
        Get
            Return My.Application.Info.Version
        End Get
    End Property

End Class
