' Stand-in for PowerPoint loading the add-in (no PowerPoint here): it creates the PowerPoint
' stand-in, loads ThisAddIn on it as Office and the VSTO runtime do, takes the automation object the
' add-in hands out (COMAddIn.Object) and calls it late-bound, as an Excel macro does.
' Usage: PowerPointHost <template> <workbook.xlsx> <output>
Module Program

    <STAThread>
    Function Main(args As String()) As Integer
        If args.Length <> 3 Then
            Console.Error.WriteLine("Usage: PowerPointHost <template> <workbook.xlsx> <output>")
            Return 2
        End If
        Dim powerPoint As New Microsoft.Office.Interop.PowerPoint.Application
        Dim addIn As New SlideFab2.ThisAddIn(New Microsoft.Office.Tools.Factory, powerPoint)
        addIn.Start()
        Dim api As Object = addIn.GetAutomationObject()
        Console.WriteLine(api.Hello())
        ' A macro passes full paths.
        api.MakeSlidesFromXlsxPath(IO.Path.GetFullPath(args(0)), IO.Path.GetFullPath(args(1)), IO.Path.GetFullPath(args(2)))
        addIn.Stop()
        Return 0
    End Function

End Module
