' Stand-in for Microsoft Word's and Office core's enumerations (see the README): only the members
' that src/ names, with Word's documented names and values. Not Office.

Namespace Microsoft.Office.Core
    Public Enum MsoTriState
        msoTrue = -1
        msoFalse = 0
    End Enum
    Public Enum MsoShapeType
        msoPicture = 13
        msoTextBox = 17
    End Enum
    Public Enum MsoAutomationSecurity
        msoAutomationSecurityByUI = 2
        msoAutomationSecurityForceDisable = 3
    End Enum
    Public Enum MsoFileValidationMode
        msoFileValidationSkip = 1
    End Enum
End Namespace

Namespace Microsoft.Office.Interop.Word
    Public Enum WdInformation
        wdActiveEndPageNumber = 3
        wdVerticalPositionRelativeToPage = 6
    End Enum
    Public Enum WdCollapseDirection
        wdCollapseEnd = 0
        wdCollapseStart = 1
    End Enum
    Public Enum WdUnits
        wdStory = 6
        wdRow = 10
    End Enum
    Public Enum WdMovementType
        wdMove = 0
    End Enum
    Public Enum WdGoToItem
        wdGoToPage = 1
    End Enum
    Public Enum WdGoToDirection
        wdGoToFirst = 1
    End Enum
    Public Enum WdSaveOptions
        wdDoNotSaveChanges = 0
    End Enum
    Public Enum WdAlertLevel
        wdAlertsAll = -1
        wdAlertsNone = 0
    End Enum
    Public Enum WdWrapTypeMerged
        wdWrapMergeInline = 0
    End Enum
    Public Enum WdPasteOptions
        wdKeepSourceFormatting = 0
    End Enum
    Public Enum WdViewType
        wdPrintView = 3
    End Enum
    Public Enum WdSeekView
        wdSeekMainDocument = 0
    End Enum
    Public Enum WdSpecialPane
        wdPaneComments = 15
    End Enum
    Public Enum WdProtectionType
        wdNoProtection = -1
        wdAllowOnlyRevisions = 0
        wdAllowOnlyComments = 1
        wdAllowOnlyFormFields = 2
        wdAllowOnlyReading = 3
    End Enum
    Public Enum WdWrapType
        wdWrapInline = 7
    End Enum
    Public Enum WdRowAlignment
        wdAlignRowLeft = 0
    End Enum
    Public Enum WdPreferredWidthType
        wdPreferredWidthAuto = 1
        wdPreferredWidthPercent = 2
        wdPreferredWidthPoints = 3
    End Enum
    Public Enum WdConstants
        wdUndefined = 9999999
    End Enum
    Public Enum WdRulerStyle
        wdAdjustNone = 0
    End Enum
    Public Enum WdPasteDataType
        wdPasteMetafilePicture = 3
        wdPasteBitmap = 4
        wdPasteEnhancedMetafile = 9
    End Enum
    Public Enum WdOLEPlacement
        wdInLine = 0
    End Enum
    Public Enum WdReferenceType
        wdRefTypeFootnote = 3
        wdRefTypeEndnote = 4
    End Enum
    Public Enum WdReferenceKind
        wdFootnoteNumberFormatted = 16
        wdEndnoteNumberFormatted = 17
    End Enum
    Public Enum WdSaveFormat
        wdFormatText = 2
        wdFormatUnicodeText = 7
        wdFormatXMLDocument = 12
        wdFormatDocumentDefault = 16
    End Enum
    Public Enum WdStyleType
        wdStyleTypeTable = 3
    End Enum
    Public Enum WdOMathType
        wdOMathDisplay = 0
        wdOMathInline = 1
    End Enum
    ''' <summary>
    ''' Only the field kinds listed here exist in this stub, so a lookup by name into this
    ''' enumeration finds nothing for the many other types that Word's WdFieldType defines.
    ''' </summary>
    Public Enum WdFieldType
        wdFieldEmpty = -1
        wdFieldRef = 3
        wdFieldIndexEntry = 4
        wdFieldSet = 6
        wdFieldIf = 7
        wdFieldTOCEntry = 9
        wdFieldStyleRef = 10
        wdFieldSequence = 12
        wdFieldTOC = 13
        wdFieldTitle = 15
        wdFieldAuthor = 17
        wdFieldNumPages = 26
        wdFieldFileName = 29
        wdFieldDate = 31
        wdFieldTime = 32
        wdFieldPage = 33
        wdFieldExpression = 34
        wdFieldQuote = 35
        wdFieldPageRef = 37
        wdFieldSymbol = 57
        wdFieldMergeField = 59
        wdFieldDocProperty = 85
        wdFieldNoteRef = 72
        wdFieldHyperlink = 88
    End Enum
End Namespace
