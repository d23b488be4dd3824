Namespace Global.Fennoren.SELVABEXLibrary

    ''' <summary>
    ''' An error whose message is meant for the user as it stands.
    ''' </summary>
    Public Class AlertException : Inherits ApplicationException
        Public Sub New(Message As String)
            MyBase.New(Message)
        End Sub
    End Class

    Namespace Logger

        ''' <summary>
        ''' Writes one line per message, led by its level, to the writer it was made with.
        ''' </summary>
        Public Class GenericLogger
            Private ReadOnly objWriter As IO.TextWriter

            Public Sub New(Writer As IO.TextWriter)
                objWriter = Writer
            End Sub

            Public Sub Debug(Message As String)
                objWriter.WriteLine("DEBUG " & Message)
            End Sub

            Public Sub [Error](Message As String)
                objWriter.WriteLine("ERROR " & Message)
            End Sub
        End Class

    End Namespace

End Namespace
