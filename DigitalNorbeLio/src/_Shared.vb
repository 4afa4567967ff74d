Imports System.IO

''' <summary>
''' Helpers the add-in's classes share: error display, its folders and temporary file names.
''' </summary>
Friend Module _Shared

    Public Sub ShowErrorMessage(ByVal ex As Exception)
        MessageBox.Show(ex.Message, Constants.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub

    ''' <summary>
    ''' The folder the add-in's assembly was loaded from, ending with a separator.
    ''' </summary>
    Public Function GetSystemFolderPath() As String
        Return Path.GetDirectoryName(GetType(Connect).Assembly.Location) & Path.DirectorySeparatorChar
    End Function

    ''' <summary>
    ''' The user's application-data folder plus Constants.AppFolderPath, ending with a separator.
    ''' </summary>
    Public Function GetAppFolderPath() As String
        Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), Constants.AppFolderPath)
    End Function

    Public Sub CreateDirectory(ByVal folder As String)
        If Not Directory.Exists(folder) Then
            Directory.CreateDirectory(folder)
        End If
    End Sub

    ''' <summary>
    ''' Deletes the folder with all it holds; a missing folder is left as it is.
    ''' </summary>
    Public Sub DeleteDirectory(ByVal folder As String)
        If Directory.Exists(folder) Then
            Directory.Delete(folder, True)
        End If
    End Sub

    ''' <summary>
    ''' A file name, without folder, that no other call gives, e.g. "20261215_221801_3f2a....bmp".
    ''' </summary>
    Public Function GetTemporaryFileName(ByVal extension As String) As String
        Return DateTime.Now.ToString("yyyyMMdd_HHmmss_") & Guid.NewGuid().ToString("N") & "." & extension
    End Function

End Module
