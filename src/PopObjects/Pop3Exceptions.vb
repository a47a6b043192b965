Option Strict On
Namespace PopObjects

    ''' <summary>
    ''' The POP3 server could not be reached.
    ''' </summary>
    Public Class Pop3ConnectException
        Inherits Exception
        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

    ''' <summary>
    ''' The server refused the user name or the password.
    ''' </summary>
    Public Class Pop3LoginException
        Inherits Exception
        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

    ''' <summary>
    ''' A message could not be fetched, or the connection is not open.
    ''' </summary>
    Public Class Pop3MessageException
        Inherits Exception
        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

    ''' <summary>
    ''' Reading from the server failed.
    ''' </summary>
    Public Class Pop3ReceiveException
        Inherits Exception
        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

    ''' <summary>
    ''' Writing to the server failed.
    ''' </summary>
    Public Class Pop3SendException
        Inherits Exception
        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

End Namespace
