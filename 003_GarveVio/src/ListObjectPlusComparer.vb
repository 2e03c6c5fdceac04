' Compares tables by name alone and hashes that same name, so sets, dictionaries and Distinct
' treat same-named tables as one entry.
Imports System.Collections.Generic

Public Class ListObjectPlusComparer
    Implements IEqualityComparer(Of ListObjectPlus)

    Public Overloads Function Equals(x As ListObjectPlus, y As ListObjectPlus) As Boolean Implements IEqualityComparer(Of ListObjectPlus).Equals
        Return x.Name = y.Name
    End Function

    Public Overloads Function GetHashCode(obj As ListObjectPlus) As Integer Implements IEqualityComparer(Of ListObjectPlus).GetHashCode
        Return obj.Name.GetHashCode
    End Function

End Class
