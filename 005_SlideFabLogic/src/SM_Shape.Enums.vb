' Defines the enumerations that SM_Shape uses for export mode, alignment, resizing and scale
' anchoring. It also has a helper that swaps fixed numeric values in an Excel range for matching
' error text.
Imports GarveVio
Imports GarveVio.AltaVel
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel
Partial Public Class SM_Shape

#Region "Methods"

    ''' <summary>
    ''' Each Replace uses xlWhole, so a cell changes only when its whole content equals the number;
    ''' cells holding the number inside other content are left alone. If one Replace throws, the
    ''' remaining replacements are skipped. The failure is logged as Fatal with the range's A1
    ''' address and is not rethrown.
    ''' </summary>
    Private Sub ReplaceErrCodesWithErr(r As Excel.Range, ByRef log As HSLogger)
        Try
            r.Replace(-2146826281, "#DIV/0!", XlLookAt.xlWhole)
            r.Replace(-2146826246, "#N/A", XlLookAt.xlWhole)
            r.Replace(-2146826259, "#NAME?", XlLookAt.xlWhole)
            r.Replace(-2146826288, "#NULL!", XlLookAt.xlWhole)
            r.Replace(-2146826252, "#NUM!", XlLookAt.xlWhole)
            r.Replace(-2146826273, "#VALUE!", XlLookAt.xlWhole)
            r.Replace(-2146826265, "#REF!", XlLookAt.xlWhole)
        Catch ex As System.Runtime.InteropServices.COMException
            log.Log(New LogEntry(LoggingEventType.Fatal, New JSONLogEntryException("Error replacing err codes", ex, {"r", r.Address(, , XlReferenceStyle.xlA1)}).Serialize, ex))
        Catch ex As Exception
            log.Log(New LogEntry(LoggingEventType.Fatal, New JSONLogEntryException("Error  replacing err codes", ex, {"r", r.Address(, , XlReferenceStyle.xlA1)}).Serialize, ex))
        End Try
    End Sub

#End Region

#Region "Enumerations"

    ''' <summary>
    ''' Values are explicit and 3 is never assigned, so converting the integer 3 gives an unnamed
    ''' value. The Description attributes hold the display text.
    ''' </summary>
    Public Enum SM_ExportMode
        <System.ComponentModel.Description("Not Set")> _
        NotSet = 0
        <System.ComponentModel.Description("Picture")> _
        Picture = 1
        <System.ComponentModel.Description("Table")> _
        Table = 2
        <System.ComponentModel.Description("Plain Text")> _
        Text = 4
        <System.ComponentModel.Description("Referenced Shape or Image")> _
        Shape = 5
        <System.ComponentModel.Description("Think-Cell Chart")> _
        ThinkCell = 6
        <System.ComponentModel.Description("Powerpoint Chart")> _
        Chart = 7
        <System.ComponentModel.Description("Image from Filename")> _
        Filename = 8
        <System.ComponentModel.Description("Linked Element")> _
        LinkedElement = 9
        <System.ComponentModel.Description("Excel Chart")> _
        ExcelChart = 10
    End Enum

    ''' <summary>
    ''' No explicit values are set, so Left is 0 and is the default.
    ''' </summary>
    Public Enum SM_HorizontalAlignment
        Left
        Center
        Right
    End Enum

    ''' <summary>
    ''' NotSet is 0, so an uninitialised variable of this type reads as NotSet.
    ''' </summary>
    Public Enum SM_ResizeMode
        NotSet
        NoResize
        ResizeHeight
        ResizeWidth
        ScaleToFit
    End Enum

    ''' <summary>
    ''' None is 0 and is the default.
    ''' </summary>
    Public Enum SM_ScaleXAnchor
        None
        Left
        Right
    End Enum

    ''' <summary>
    ''' None is 0 and is the default.
    ''' </summary>
    Public Enum SM_ScaleYAnchor
        None
        Top
        Bottom
    End Enum

    ''' <summary>
    ''' Top is 0 and is the default.
    ''' </summary>
    Public Enum SM_VerticalAlignment
        Top
        Middle
        Bottom
    End Enum

#End Region

End Class
