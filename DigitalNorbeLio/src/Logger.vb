''' <summary>
''' Writes text to a file that is created or overwritten when the object is built. logging appends
''' text with no line break, and loggingEnd ends the line with CRLF. Dispose closes the writer, so
''' all writes must come before it.
''' </summary>
Public Class Logger
    Implements IDisposable

    Protected mFileName As String
    Protected mHandle As IO.StreamWriter

    Public Sub New(ByVal filename As String)
        Me.mHandle = New System.IO.StreamWriter(filename, False)
        Me.mFileName = filename
    End Sub

    Public Sub logging(ByVal text As String)
        Me.mHandle.Write(text)
    End Sub

    Public Sub loggingEnd()
        Me.mHandle.Write(vbCrLf)
    End Sub

    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        Me.mHandle.Close()
    End Sub

    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

End Class
