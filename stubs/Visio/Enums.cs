// Stands in for Visio's automation constants (Visio is not to be had here). Only the members the
// add-in, the host example and the tests use; the numbers are those of Visio's public reference.

namespace Microsoft.Office.Interop.Visio
{
    public enum VisBoolean
    {
        visFalse = 0,
        visTrue = -1
    }

    public enum VisSectionIndices
    {
        visSectionObject = 1,
        visSectionCharacter = 3,
        visSectionParagraph = 4,
        visSectionFirstComponent = 10,
        visSectionLastComponent = 239,
        visSectionUser = 242
    }

    public enum VisRowIndices
    {
        visRowLast = -2,
        visRowComponent = 0,
        visRowVertex = 1,
        visRowCharacter = 0,
        visRowParagraph = 0,
        visRowUser = 0,
        visRowXFormOut = 1,
        visRowLine = 2,
        visRowFill = 3,
        visRowXForm1D = 4,
        visRowEvent = 5,
        visRowForeign = 9,
        visRowPage = 10,
        visRowText = 11,
        visRowMisc = 17,
        visRowRulerGrid = 18,
        visRowImage = 21,
        visRowPrintProperties = 25
    }

    public enum VisCellIndices
    {
        // visRowXFormOut
        visXFormPinX = 0,
        visXFormPinY = 1,
        visXFormWidth = 2,
        visXFormHeight = 3,
        visXFormLocPinX = 4,
        visXFormLocPinY = 5,
        visXFormAngle = 6,

        // visRowLine
        visLineWeight = 0,
        visLineColor = 1,
        visLinePattern = 2,
        visLineRounding = 3,
        visLineBeginArrow = 5,
        visLineEndArrow = 6,
        visLineColorTrans = 9,

        // visRowFill
        visFillForegnd = 0,
        visFillBkgnd = 1,
        visFillPattern = 2,
        visFillForegndTrans = 6,
        visFillBkgndTrans = 7,

        // visRowXForm1D
        vis1DBeginX = 0,
        vis1DBeginY = 1,
        vis1DEndX = 2,
        vis1DEndY = 3,

        // visRowEvent
        visEvtCellDrop = 4,

        // visRowForeign
        visFrgnImgOffsetX = 0,
        visFrgnImgOffsetY = 1,
        visFrgnImgWidth = 2,
        visFrgnImgHeight = 3,

        // visRowPage
        visPageWidth = 0,
        visPageHeight = 1,

        // visRowText
        visTxtBlkBkgnd = 5,
        visTxtBlkBkgndTrans = 11,

        // visRowMisc
        visHideText = 5,

        // visRowRulerGrid
        visXRulerOrigin = 4,
        visYRulerOrigin = 5,
        visXGridOrigin = 10,
        visYGridOrigin = 11,

        // visRowImage
        visImageTransparency = 6,

        // visRowPrintProperties
        visPrintPropertiesOnPage = 10,
        visPrintPropertiesPageOrientation = 16,

        // visSectionCharacter
        visCharacterFont = 0,
        visCharacterColor = 1,
        visCharacterStyle = 2,
        visCharacterSize = 7,
        visCharacterColorTrans = 17,
        visCharacterLangID = 57,

        // visSectionParagraph
        visHorzAlign = 6,

        // visRowComponent of a geometry section
        visCompNoFill = 0,
        visCompNoLine = 1,
        visCompNoShow = 2,

        // vertex rows of a geometry section
        visX = 0,
        visY = 1,
        visEllipseCenterX = 0,
        visEllipseCenterY = 1,
        visEllipseMajorX = 2,
        visEllipseMajorY = 3,
        visEllipseMinorX = 4,
        visEllipseMinorY = 5,

        // visSectionUser
        visUserValue = 0,
        visUserPrompt = 1
    }

    public enum VisRowTags
    {
        visTagDefault = 0,
        visTagComponent = 137,
        visTagMoveTo = 138,
        visTagLineTo = 139,
        visTagEllipse = 143
    }

    public enum VisCellVals
    {
        visPPOPortrait = 1,
        visPPOLandscape = 2,
        visBold = 1,
        visItalic = 2,
        visUnderLine = 4,
        visHorzLeft = 0,
        visHorzCenter = 1,
        visHorzRight = 2
    }

    public enum VisShapeTypes
    {
        visTypePage = 1,
        visTypeGroup = 2,
        visTypeShape = 3,
        visTypeForeignObject = 4,
        visTypeGuide = 5,
        visTypeDoc = 6
    }

    public enum VisWinTypes
    {
        visDrawing = 1,
        visPageWin = 128
    }

    /// <summary>Event codes are Short values: window added = visEvtAdd + visEvtWindow = -32767.</summary>
    public enum VisEventCodes : short
    {
        /// <summary>
        /// This stub declares the enum over short, so members combine and cast straight to the
        /// Short event codes, whereas the Visio interop assembly declares its enums over Int32.
        /// </summary>
        visEvtIdMostRecent = 0,
        visEvtCodeDocSave = 3,
        visEvtCodeDocSaveAs = 4,
        visEvtCodeBefDocSave = 7,
        visEvtCodeBefDocSaveAs = 8,
        visEvtAdd = unchecked((short)0x8000),
        visEvtDel = 0x4000,
        visEvtWindow = 0x1,
        visEvtDoc = 0x2,
        visEvtPage = 0x10,
        visEvtShape = 0x40,
        visEvtApp = 0x1000,
        visEvtMarker = 0x100
    }

    public enum VisSelectArgs
    {
        visDeselect = 1,
        visSelect = 2,
        visDeselectAll = 256
    }

    public enum VisOpenSaveArgs
    {
        visAddHidden = 64
    }

    public enum VisMeasurementSystem
    {
        visMSDefault = 0,
        visMSMetric = 1,
        visMSUS = 2
    }

    public enum VisGuideTypes
    {
        visPoint = 1,
        visHorz = 2,
        visVert = 3
    }

    public enum VisUIObjSets
    {
        visUIObjSetDrawing = 2
    }
}
