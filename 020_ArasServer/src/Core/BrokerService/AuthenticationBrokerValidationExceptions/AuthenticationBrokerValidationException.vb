' Defines one base exception for failed authentication broker token checks and four subclasses for
' timeout, bad format, wrong file id and missing permissions. Each subclass fixes its text by
' overriding Message, so no constructor takes a message. Catching the base type handles all four
' together, while catching a subclass handles one case.
Imports System

Namespace Aras.Server.Core.BrokerService.AuthenticationBrokerValidationExceptions
    ''' <summary>
    ''' Base type for the whole family. It adds nothing to Exception, so its Message stays the
    ''' default Exception text.
    ''' </summary>
    <Serializable()> _
    Public Class AuthenticationBrokerValidationException
        Inherits Exception

        Public Sub New()
            MyBase.New()
        End Sub
    End Class

    <Serializable()> _
    Public Class TokenTimeOutException
        Inherits AuthenticationBrokerValidationException

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' The override ignores anything stored by the base, so this text is returned whatever was
        ''' set elsewhere.
        ''' </summary>
        Public Overrides ReadOnly Property Message() As String
            Get
                Return "Time out for this token"
            End Get
        End Property
    End Class

    <Serializable()> _
    Public Class WrongTokenFormatException
        Inherits AuthenticationBrokerValidationException

        Public Sub New()
            MyBase.New()
        End Sub

        Public Overrides ReadOnly Property Message() As String
            Get
                Return "Wrong token format"
            End Get
        End Property
    End Class

    <Serializable()> _
    Public Class IncorrectFileIdException
        Inherits AuthenticationBrokerValidationException

        Public Sub New()
            MyBase.New()
        End Sub

        Public Overrides ReadOnly Property Message() As String
            Get
                Return "Wrong token for this fileId"
            End Get
        End Property
    End Class

    <Serializable()> _
    Public Class PermissionsException
        Inherits AuthenticationBrokerValidationException

        Public Sub New()
            MyBase.New()
        End Sub

        Public Overrides ReadOnly Property Message() As String
            Get
                Return "User hasn't enough permissions for this file"
            End Get
        End Property
    End Class

End Namespace
