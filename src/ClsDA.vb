Imports System.Data.SqlClient

''' <summary>
''' Data access on Module1's db connection. Errors are not caught here: they reach the caller.
''' </summary>
Public Class ClsDA

    Public Function GetRecords(ByVal lSql As String) As SqlDataReader
        Dim lCmd As New SqlCommand(lSql, db)
        Return lCmd.ExecuteReader()
    End Function

    Public Function ExecuteDataTable(ByVal lSql As String) As DataTable
        Dim lDT As New DataTable
        Using lAdapter As New SqlDataAdapter(lSql, db)
            lAdapter.Fill(lDT)
        End Using
        Return lDT
    End Function

    Public Sub InsertUpdateDeleteRecord(ByVal lSql As String)
        Using lCmd As New SqlCommand(lSql, db)
            lCmd.ExecuteNonQuery()
        End Using
    End Sub

End Class
