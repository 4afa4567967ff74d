Imports Microsoft.Office.Interop

Namespace ShapeWrapper
    ''' <summary>
    ''' Text wrapper. It reads the first character and paragraph rows of the shape, so the whole text
    ''' takes the format of its first character, and gives the values in the units ShapeText takes.
    ''' </summary>
    Friend Class TextShape
        Inherits ImageTextAbstract

        Sub New(ByVal shape As Visio.Shape)
            MyBase.New(shape)

            'コンストラクタ(New)のイベント
            'クラス内の処理に先立って実行される
            '1.変数、定数の初期化
        End Sub

        Private Function CharacterCell(ByVal cell As Visio.VisCellIndices) As Visio.Cell
            Return mShape.CellsSRC(Visio.VisSectionIndices.visSectionCharacter, _
                                   Visio.VisRowIndices.visRowCharacter, cell)
        End Function

        ''' <summary>
        ''' Palette index to 0x00BBGGRR, as ShapeAbstract turns colour cells into colours.
        ''' </summary>
        Private Function colorIndexToUInt(ByVal colorIndex As Integer) As UInteger
            Dim color As Visio.Color
            If mShape.Document.Colors.Count - 1 < colorIndex Then
                color = mShape.Document.Colors(1)
            Else
                color = mShape.Document.Colors(colorIndex)
            End If
            Return CUInt(color.Red + (color.Green * 256) + (color.Blue * 65536))
        End Function

#Region "public"

        ''' <summary>
        ''' The text with Visio's paragraph and line breaks turned into the "\r" that ShapeText
        ''' splits lines on.
        ''' </summary>
        Public ReadOnly Property TextProEX() As String
            Get
                Return mShape.Text.Replace(vbCrLf, vbCr).Replace(vbLf, vbCr).Replace(ChrW(&H2028), vbCr)
            End Get
        End Property

        ''' <summary>
        ''' The font cell holds an ID into the document's fonts.
        ''' </summary>
        Public ReadOnly Property TextFont() As String
            Get
                Return mShape.Document.Fonts.ItemFromID(CInt(CharacterCell(Visio.VisCellIndices.visCharacterFont).ResultIU)).Name
            End Get
        End Property

        ''' <summary>
        ''' The size in dots at 96 dpi: 12 pt is 1/6 in and gives 16.
        ''' </summary>
        Public ReadOnly Property TextPointsProEX() As Integer
            Get
                Return CInt(CharacterCell(Visio.VisCellIndices.visCharacterSize).ResultIU * 96)
            End Get
        End Property

        Public ReadOnly Property TextLangID() As Integer
            Get
                Return CInt(CharacterCell(Visio.VisCellIndices.visCharacterLangID).ResultIU)
            End Get
        End Property

        Public ReadOnly Property TextColor() As UInteger
            Get
                Return colorIndexToUInt(CInt(CharacterCell(Visio.VisCellIndices.visCharacterColor).ResultIU))
            End Get
        End Property

        ''' <summary>
        ''' The text block's background: 0 in the cell is none, otherwise the palette index plus one.
        ''' A fully transparent background is none as well.
        ''' </summary>
        Public ReadOnly Property TextFillColor() As UInteger
            Get
                Dim bkgnd As Integer = CInt(mShape.CellsSRC(Visio.VisSectionIndices.visSectionObject, _
                                                            Visio.VisRowIndices.visRowText, _
                                                            Visio.VisCellIndices.visTxtBlkBkgnd).ResultIU)
                Dim bkgndTrans As Double = mShape.CellsSRC(Visio.VisSectionIndices.visSectionObject, _
                                                           Visio.VisRowIndices.visRowText, _
                                                           Visio.VisCellIndices.visTxtBlkBkgndTrans).ResultIU
                If bkgnd = 0 Or bkgndTrans >= 1 Then
                    Return Constants.NoneColor
                End If
                Return colorIndexToUInt(bkgnd - 1)
            End Get
        End Property

        Public ReadOnly Property TextBold() As Boolean
            Get
                Return (CInt(CharacterCell(Visio.VisCellIndices.visCharacterStyle).ResultIU) And Visio.VisCellVals.visBold) <> 0
            End Get
        End Property

        Public ReadOnly Property TextItalic() As Boolean
            Get
                Return (CInt(CharacterCell(Visio.VisCellIndices.visCharacterStyle).ResultIU) And Visio.VisCellVals.visItalic) <> 0
            End Get
        End Property

        ''' <summary>
        ''' 0 left, 1 centre, 2 right; justified and forced alignments give left.
        ''' </summary>
        Public ReadOnly Property TextHAlign() As Integer
            Get
                Dim align As Integer = CInt(mShape.CellsSRC(Visio.VisSectionIndices.visSectionParagraph, _
                                                            Visio.VisRowIndices.visRowParagraph, _
                                                            Visio.VisCellIndices.visHorzAlign).ResultIU)
                If align = Visio.VisCellVals.visHorzCenter Or align = Visio.VisCellVals.visHorzRight Then
                    Return align
                End If
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' The text colour's transparency in percent, and 100 when the text is hidden.
        ''' </summary>
        Public ReadOnly Property TextTransparent() As Integer
            Get
                If mShape.CellsSRC(Visio.VisSectionIndices.visSectionObject, _
                                   Visio.VisRowIndices.visRowMisc, _
                                   Visio.VisCellIndices.visHideText).ResultIU <> 0 Then
                    Return 100
                End If
                Return CInt(CharacterCell(Visio.VisCellIndices.visCharacterColorTrans).ResultIU * 100)
            End Get
        End Property

#End Region

    End Class
End Namespace
