' Holds shared helpers: one turns DataRow arrays into IRow arrays, either in full or capped to a
' count; one takes only the first row; and one compares two values after converting the second to
' the first one's type. Array.Copy casts each element, so the rows must implement IRow.
Option Strict Off
Option Explicit On

Imports Welvoto.Topoforms.Engine.Data
Namespace Global.Welvoto.Topoforms.Engine.API
Public Class Data

    ''' <summary>
    ''' An empty input gives an empty array. A maxRow of -1 or above the length copies every row.
    ''' With 10 rows and maxRow 3, the first 3 are copied; a maxRow of 0 gives an empty array.
    ''' </summary>
    Public Overloads Shared Function GenerateIRows(ByVal pRows() As DataRow, Optional ByVal maxRow As Integer = -1) As Engine.Data.IRow()

        Dim ret() As Engine.Data.IRow

        If pRows.Length = 0 Then
            ReDim ret(-1)
            Return ret
        End If

        If maxRow = -1 Or maxRow > pRows.Length Then
            ReDim ret(pRows.Length - 1)
            Array.Copy(pRows, ret, pRows.Length)
        Else
            ReDim ret(maxRow - 1)
            Array.Copy(pRows, ret, maxRow)
        End If
        Return ret

    End Function

    Public Overloads Shared Function GenerateIRow(ByVal pRows() As DataRow) As Engine.Data.IRow

        Dim ret() As Engine.Data.IRow

        If pRows.Length = 0 Then
            ReDim ret(-1)
        Else
            ' Allocates two slots but fills only the first, which is the one returned.
            ReDim ret(1)
            Array.Copy(pRows, ret, 1)
        End If

        If ret.Length > 0 Then
            Return ret(0)
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Converts o2 to o1's type first, so 5 and "5" are equal. A Nothing o1 or a failed conversion
    ''' makes the call throw, and that is caught and gives False.
    ''' </summary>
    Public Overloads Shared Function IsEqual(ByVal o1 As Object, ByVal o2 As Object) As Boolean

        Try

            IsEqual = o1.Equals(Convert.ChangeType(o2, o1.GetType))

        Catch ex As Exception
            IsEqual = False
        End Try

    End Function

End Class
End Namespace
