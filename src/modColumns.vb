' Looks up a value in a string array and returns its one-based position at the first exact match,
' or 0 when absent.
Option Strict Off
Option Explicit On 
Module modColumns

Public Function FindIndex(ByRef Columns() As String, ByRef ColumnValue As String) As Integer

    Dim iCount As Integer
    Dim iIndex As Integer
    
    iIndex = 0
    For iCount = 0 To UBound(Columns)
        If Columns(iCount) = ColumnValue Then
            iIndex = iCount + 1
            Exit For
        End If
    Next
    
    FindIndex = iIndex
End Function
End Module
