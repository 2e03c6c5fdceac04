Imports Microsoft.Office.Interop.Excel

''' <summary>
''' allows to save Named Ranges that have defined names, referstos with worksheet information which would require to call an excel object each time to get.
''' </summary>
Public Class NamedRangePlus
    ReadOnly Property Name As String
    ReadOnly Property RefersTo As String
    ''' <summary>
    ''' Derived from RefersTo on every read, so no Excel object is needed after construction.
    ''' </summary>
    ReadOnly Property RefersToWorksheetName As String
        Get
            Return GetWorksheetNameFromString(RefersTo)
        End Get
    End Property
    ReadOnly Property Address As String
        Get
            Return GetAddressFromString(RefersTo)
        End Get
    End Property

    ''' <summary>
    ''' RefersTo is stored exactly as given. Sheet name and address depend on its format.
    ''' </summary>
    Sub New(n As String, r As String)
        _Name = n
        _RefersTo = r
    End Sub

End Class
