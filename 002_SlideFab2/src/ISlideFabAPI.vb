''' <summary>
''' The add-in's automation interface, which other programs (an Excel macro) reach through
''' COMAddIn.Object; SlideFabAPI implements it.
''' </summary>
<ComVisible(True)>
<InterfaceType(ComInterfaceType.InterfaceIsDual)>
Public Interface ISlideFabAPI

    Function Hello() As String

    Sub MakeSlidesFromXlsxPath(ByVal pptInputPath As String, ByVal xlsxPath As String, ByVal pptOutputPath As String, Optional updateLinks As Boolean = False)

    Sub MakeSlidesFromWb(ByVal pptInputPath As String, ByVal wb As Excel.Workbook, ByVal pptOutputPath As String, Optional updateLinks As Boolean = False, Optional withWindow As MsoTriState = MsoTriState.msoFalse)

    Sub MakeSlides(ByVal p As PowerPoint.Presentation, ByVal wb As Excel.Workbook, Optional ByVal pptOutputPath As String = Nothing)

End Interface
