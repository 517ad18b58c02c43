Imports System.Configuration
Imports System.Data
Imports Npgsql

Namespace Cylaza.Mediware.CAS.Domain

    ''' <summary>
    ''' Reads the theatre checklists from the database named by the connection string
    ''' "ConnectionString" in Web.config.
    ''' </summary>
    Public Class TheaterBLL

        ''' <summary>
        ''' The checklist groups of a module and checklist (CG_CODE, CGC_DESC), ordered by code.
        ''' The filter is appended to the WHERE clause as it is given.
        ''' </summary>
        Public Function GetCheckListGroup(ByVal moduleCode As String, ByVal checkListId As String, ByVal filter As String) As DataTable
            Return Fill("SELECT CG_CODE, CGC_DESC FROM CHKLISTGROUP" &
                        " WHERE CGC_MODULECODE = @module AND CGC_CHECKLISTID = @checklist " & filter &
                        " ORDER BY CG_CODE", moduleCode, checkListId, Nothing)
        End Function

        ''' <summary>
        ''' The active items of a module and checklist with the answers saved for a booking
        ''' (null where none is saved), ordered by CCN_SLNO. The filter is appended to the WHERE
        ''' clause as it is given.
        ''' </summary>
        Public Function GetCheckList(ByVal moduleCode As String, ByVal bookingNo As String, ByVal checkListId As String, ByVal filter As String) As DataTable
            Return Fill("SELECT COMMONCHECKLIST.CCN_SLNO, CCC_DESC, CCC_YESQUEST, CCC_NOQUEST, TBC_ANSWER, TBC_YESANS, TBC_NOANS" &
                        " FROM COMMONCHECKLIST LEFT JOIN THEATERBOOKINGCHECKLIST" &
                        " ON THEATERBOOKINGCHECKLIST.CCN_SLNO = COMMONCHECKLIST.CCN_SLNO" &
                        " AND THEATERBOOKINGCHECKLIST.TBN_SLNO = CAST(@booking AS INTEGER)" &
                        " WHERE CCC_MODULECODE = @module AND CCC_CHECKLISTID = @checklist AND CCC_STATUS = 'Y' " & filter &
                        " ORDER BY COMMONCHECKLIST.CCN_SLNO", moduleCode, checkListId, bookingNo)
        End Function

        Private Function Fill(ByVal sql As String, ByVal moduleCode As String, ByVal checkListId As String, ByVal bookingNo As String) As DataTable
            Dim table As New DataTable
            Using conn As New NpgsqlConnection(ConfigurationManager.ConnectionStrings("ConnectionString").ConnectionString)
                Using cmd As New NpgsqlCommand(sql, conn)
                    cmd.Parameters.AddWithValue("module", moduleCode)
                    cmd.Parameters.AddWithValue("checklist", checkListId)
                    cmd.Parameters.Add("booking", NpgsqlTypes.NpgsqlDbType.Text).Value = If(CObj(bookingNo), DBNull.Value)
                    Using adapter As New NpgsqlDataAdapter(cmd)
                        adapter.Fill(table)
                    End Using
                End Using
            End Using
            Return table
        End Function

    End Class

End Namespace
