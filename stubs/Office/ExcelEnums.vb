' Stands in for Excel (Microsoft.Office.Interop.Excel): the enumerations and values that the add-in names.
Namespace Microsoft.Office.Interop.Excel

    ''' <summary>
    ''' Each enumeration here has only a few of the members of Excel's enumeration of that name.
    ''' Code that names any other member will not compile against these.
    ''' </summary>
    Public Enum XlPageOrientation
        xlPortrait = 1
        xlLandscape = 2
    End Enum

    Public Enum XlPasteType
        xlPasteFormats = -4122
    End Enum

    Public Enum XlPasteSpecialOperation
        xlPasteSpecialOperationNone = -4142
    End Enum

    Public Enum XlDirection
        xlUp = -4162
        xlToLeft = -4159
    End Enum

    Public Enum XlFileFormat
        xlOpenXMLWorkbook = 51
    End Enum

    Public Enum XlBordersIndex
        xlEdgeLeft = 7
        xlEdgeTop = 8
        xlEdgeBottom = 9
        xlEdgeRight = 10
        xlInsideVertical = 11
        xlInsideHorizontal = 12
    End Enum

    Public Enum XlLineStyle
        xlContinuous = 1
        xlDot = -4118
        xlLineStyleNone = -4142
    End Enum

    Public Enum XlBorderWeight
        xlThin = 2
        xlMedium = -4138
    End Enum

    Public Enum XlPaperSize
        xlPaperA3 = 8
        xlPaperA4 = 9
    End Enum

    Public Enum XlCutCopyMode
        xlCopy = 1
        xlCut = 2
    End Enum

    Public Enum XlPlacement
        xlMoveAndSize = 1
        xlMove = 2
    End Enum

    Public Enum XlDVType
        xlValidateWholeNumber = 1
        xlValidateDecimal = 2
        xlValidateList = 3
    End Enum

    Public Enum XlDVAlertStyle
        xlValidAlertStop = 1
    End Enum

    Public Enum XlFormatConditionOperator
        xlBetween = 1
        xlGreaterEqual = 7
    End Enum

    Public Enum XlWBATemplate
        xlWBATWorksheet = -4167
    End Enum

    Public Enum XlHAlign
        xlHAlignCenter = -4108
        xlHAlignRight = -4152
    End Enum

    Public Enum XlVAlign
        xlVAlignBottom = -4107
        xlVAlignCenter = -4108
    End Enum

    Public Enum XlSheetVisibility
        xlSheetVisible = -1
    End Enum

    Public Enum XlReferenceStyle
        xlA1 = 1
    End Enum

    Public Enum XlRangeValueDataType
        xlRangeValueXMLSpreadsheet = 11
    End Enum

    Public Enum XlInsertShiftDirection
        xlShiftDown = -4121
    End Enum

    Public Enum XlChartType
        xlXYScatterLinesNoMarkers = 75
    End Enum

    Public Enum XlAxisType
        xlCategory = 1
        xlValue = 2
    End Enum

    Public Enum XlCalculation
        xlCalculationManual = -4135
        xlCalculationAutomatic = -4105
    End Enum

    Public Enum XlColorIndex
        xlColorIndexNone = -4142
    End Enum

    Public Enum XlLink
        xlExcelLinks = 1
    End Enum

    Public Enum XlLinkType
        xlLinkTypeExcelLinks = 1
    End Enum

    Public Enum XlListObjectSourceType
        xlSrcRange = 1
    End Enum

    Public Enum XlPattern
        xlPatternNone = -4142
    End Enum

    Public Enum XlYesNoGuess
        xlYes = 1
    End Enum

End Namespace
