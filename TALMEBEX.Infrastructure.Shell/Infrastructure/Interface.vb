Imports System.Runtime.CompilerServices
Imports System.Runtime.Serialization

Namespace Global.TALMEBEX.Infrastructure.Interface

    Public Class EventArgs(Of T)
        Inherits System.EventArgs

        Public Property Data As T

        Public Sub New(ByVal data As T)
            Me.Data = data
        End Sub
    End Class

    ''' <summary>
    ''' Both values are fixed at construction. ShellApplication's login handler reads the claims
    ''' principal from First and the error text from Second.
    ''' </summary>
    Public Class EventArgs(Of T1, T2)
        Inherits System.EventArgs

        Public ReadOnly Property First As T1
        Public ReadOnly Property Second As T2

        Public Sub New(ByVal first As T1, ByVal second As T2)
            Me.First = first
            Me.Second = second
        End Sub
    End Class

    Public Module WICExtensions
        ''' <summary>
        ''' Compares two strings without regard to case.
        ''' </summary>
        <Extension()>
        Public Function IsEqual(ByVal value As String, ByVal other As String) As Boolean
            ' The comparison is ordinal and ignores culture. Two Nothing values count as equal,
            ' but Nothing never equals an empty string. Because this is an extension, it can be
            ' called on a Nothing string without throwing.
            Return String.Equals(value, other, StringComparison.OrdinalIgnoreCase)
        End Function
    End Module

End Namespace

Namespace Global.TALMEBEX.Infrastructure.Interface.BusinessEntities

    ''' <summary>
    ''' The shared fields hold one login result for the whole process. The shell sets them when SSO
    ''' succeeds, and DeactivateThisSession clears the name and flag but leaves Message as it is.
    ''' </summary>
    Public Class SSOLoginResult
        Public Shared Message As String
        Public Shared LoginName As String
        Public Shared LoginThruSSO As Boolean
    End Class

    <DataContract()>
    Public Class OpenIDSSOConfig
        <DataMember()> Public Property ServiceURL As String
        <DataMember()> Public Property ClientId As String
        <DataMember()> Public Property SecretKey As String
        <DataMember()> Public Property RedirectURL As String
    End Class

End Namespace
