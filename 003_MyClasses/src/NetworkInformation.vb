Imports System.Net.NetworkInformation

''' <summary>
''' Whether this computer has joined a domain, and which.
''' </summary>
Public Class NetworkInformation
    Public Enum JoinStatus
        NotJoined
        JoinedToDomain
    End Enum

    Private _Status As JoinStatus
    Private _DomainName As String

    Public ReadOnly Property Status As JoinStatus
        Get
            Return _Status
        End Get
    End Property

    Public ReadOnly Property DomainName As String
        Get
            Return _DomainName
        End Get
    End Property

    ''' <summary>
    ''' This computer, as the framework sees it ("(none)" is what Linux reports for no domain).
    ''' </summary>
    Public Shared ReadOnly Property LocalComputer As NetworkInformation
        Get
            Dim info As New NetworkInformation
            info._DomainName = IPGlobalProperties.GetIPGlobalProperties().DomainName
            If info._DomainName <> "" AndAlso info._DomainName <> "(none)" Then info._Status = JoinStatus.JoinedToDomain
            Return info
        End Get
    End Property
End Class
