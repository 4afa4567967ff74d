' Reads localized UI strings from an XML file and reports on the culture that was current when the
' object was built. Globalization.LoadXML builds a LoadXML for a path, and its constructor fills a
' StringDictionary at once. Callers such as the forms then look up strings by key through Item.
' GlobalizationAbstract reads the LCID once in its constructor, so IsJapanese and IsNotJapanese
' never see a later change to CurrentCulture.
Imports System.Globalization
Imports System.Collections.Specialized
Imports System.Xml
Imports System.Xml.Serialization
Imports System.IO

Namespace GlobalizationWrapper

Public Class Globalization
    Inherits GlobalizationAbstract

    Public Sub New()

    End Sub

#Region "Methods/Functions definitions"
    ''' <summary>
    ''' Each call reads the file again into a new, separate dictionary, because nothing is cached
    ''' between calls.
    ''' </summary>
    Public Function LoadXML(ByVal filePath As String) As LoadXML
        Return New Digital.NorbeLio.GlobalizationWrapper.LoadXML(filePath)
    End Function
#End Region

End Class

Public MustInherit Class GlobalizationAbstract
    Protected LCID As Integer

    Public Sub New()
        Me.LCID = System.Globalization.CultureInfo.CurrentCulture.LCID
    End Sub

#Region "Methods/Functions"
    ''' <summary>
    ''' True only for LCID 17 or 1041; any other value falls out of the Select and returns False.
    ''' </summary>
    Public ReadOnly Property IsJapanese() As Boolean
        Get
            Select Case Me.LCID
                Case 17, 1041
                    Return True
            End Select
            Return False
        End Get
    End Property

    ''' <summary>
    ''' False only when the LCID is exactly 1041; every other value returns True.
    ''' </summary>
    Public ReadOnly Property IsNotJapanese() As Boolean
        Get
            Select Case Me.LCID
                Case Is <> 1041
                    Return True
            End Select
            Return False
        End Get
    End Property
#End Region

End Class

Public Class LoadXML
    Protected mFilePath As String
    Protected mSettings As New StringDictionary

    Public Sub New(ByVal filepath As String)
        Me.initialize(filepath)
    End Sub

#Region "Methods/Functions"
    ''' <summary>
    ''' A missing file, a read error or a malformed document leaves the dictionary empty, and every
    ''' later lookup then yields Nothing.
    ''' </summary>
    Private Function initialize(ByVal filePath As String) As Integer
        Me.mFilePath = filePath

        If File.Exists(filePath) Then
            Dim stream As FileStream = Nothing
            Try
                Dim serializer As New XmlSerializer(GetType(DictionaryEntry()))
                stream = New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.Read)
                Dim readerSettings As New XmlReaderSettings()
                ' The reader refuses DTDs and has no resolver, so parsing fetches no external
                ' entities or documents.
                readerSettings.DtdProcessing = DtdProcessing.Prohibit
                readerSettings.XmlResolver = Nothing
                Dim reader As XmlReader = XmlReader.Create(stream, readerSettings)
                Dim entries() As DictionaryEntry = CType(serializer.Deserialize(reader), DictionaryEntry())
                ' Deserialize from xml file, if at least one value was found:
                If (entries.Length > 0) Then
                    For Each et As DictionaryEntry In entries

                        Try
                            ' StringDictionary keys are case-insensitive. A duplicate or null key
                            ' makes Add throw, and the exception is swallowed, so the first entry
                            ' for a key wins and later ones are skipped.
                            Me.mSettings.Add(CStr(et.Key), CStr(et.Value))
                        Catch
                        End Try

                    Next
                End If
                stream.Close()

            Catch
                ' A file that fails to read is closed here, as it is after a good read.
                If Not IsNothing(stream) Then stream.Close()
            End Try
        End If
    End Function

    ''' <summary>
    ''' A key that is absent returns Nothing instead of throwing.
    ''' </summary>
    Public Function Item(ByVal key As String) As String
        Return Me.mSettings.Item(key)
    End Function
#End Region

End Class

End Namespace
