''' <summary>Writes plain timestamped log lines on standard output.</summary>
Public Class LogHandler
    ''' <summary>
    ''' Printed after the level on every line, to show which component wrote it.
    ''' </summary>
    Private m_name As String

    Public Sub New(ByVal Name As String)
        m_name = Name
    End Sub

    Public Sub Info(ByVal Message As String)
        WriteLine("INFO", Message)
    End Sub

    Public Sub Debug(ByVal Message As String)
        WriteLine("DEBUG", Message)
    End Sub

    Public Sub [Error](ByVal Message As String, Optional ByVal ex As Exception = Nothing)
        ' The exception goes in through its ToString, so its type, message and stack trace follow
        ' the message.
        WriteLine("ERROR", If(ex Is Nothing, Message, String.Format("{0} : {1}", Message, ex)))
    End Sub

    Private Sub WriteLine(ByVal Level As String, ByVal Message As String)
        Console.WriteLine(String.Format("{0:yyyy-MM-dd HH:mm:ss.fff} {1} {2} - {3}", DateTime.Now, Level, m_name, Message))
    End Sub
End Class
