' Builds the post-operative checklist as a server-side table of questions and puts it in the
' page's placeholder on the first request only. TheaterBLL supplies the data: the list of groups
' first, then each group's questions with the stored answers for the record named by the Tbslno
' request item, and then a General section of questions that belong to no group. Each question row
' holds a serial number, the question text with a hidden serial, a Yes checkbox, an optional Yes
' follow-up area, a No checkbox and an optional No follow-up area. A follow-up area is visible
' only when the stored answer matches its side. Page_Load checks the session on every request and
' calls DrawTable only when the request is not a postback.
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.OleDb
Imports System.IO
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Class Theatre_PostOperativeChecklist : Inherits System.Web.UI.Page

    ''' <summary>
    ''' Shared helper that the page uses for the session check, for writing exceptions to the log
    ''' and for sending client script.
    ''' </summary>
    Dim _genFun As New GenFunction
    ''' <summary>
    ''' Builds the whole table in memory and adds it to plhChkList only as the last step, so any
    ''' exception leaves the placeholder empty.
    ''' </summary>
    Private Sub DrawTable()
        Try
            Dim objTheater As New Cylaza.Mediware.CAS.Domain.TheaterBLL
            Dim oTable As New Web.UI.WebControls.Table
            ' The group loop and the General section both use i to build control IDs; the General
            ' section picks it up at whatever value the group loop leaves behind.
            Dim i As Integer = 0
            ' Removes anything already in the placeholder before the new table is built, so a
            ' repeated call does not stack a second table.
            plhChkList.Controls.Clear()
            oTable.CellPadding = 5
            oTable.CellSpacing = 0
            oTable.Attributes.Add("class", "CommonTable")
            oTable.ID = "tblMasterItems"
            oTable.Style.Add("margin-bottom", "25px")
            oTable.Style.Add("margin-top", "0px")
            oTable.Style.Add("line-height", "15px")
            oTable.Style.Add("cursor", "pointer")
            oTable.Style.Add("text-align", "left")
            oTable.Style.Add("width", "100%")

            Dim RowHead As New Web.UI.WebControls.TableRow
            RowHead.Style.Add("background-color", "#e3e2e2")
            ' Because the row is marked as a header section, ASP.NET renders it inside a thead
            ' element, apart from the question rows.
            RowHead.TableSection = TableRowSection.TableHeader

            ' The six header cells set the column layout (4, 32, 5, 30, 5 and 30 percent), and
            ' every question row below repeats these widths.
            Dim cellSLHead As New Web.UI.WebControls.TableCell
            cellSLHead.Style.Add("width", "4%")
            cellSLHead.Text = "<b>S#</b>"
            RowHead.Controls.Add(cellSLHead)

            Dim cellQuest As New Web.UI.WebControls.TableCell
            cellQuest.Style.Add("width", "32%")
            cellQuest.Text = "<b>Question</b>"
            RowHead.Controls.Add(cellQuest)

            Dim cellYes As New Web.UI.WebControls.TableCell
            cellYes.Style.Add("width", "5%")
            cellYes.Text = "<b>Yes</b>"
            RowHead.Controls.Add(cellYes)

            Dim cellYesText As New Web.UI.WebControls.TableCell
            cellYesText.Style.Add("width", "30%")
            cellYesText.Text = "<b></b>"
            RowHead.Controls.Add(cellYesText)

            Dim cellNo As New Web.UI.WebControls.TableCell
            cellNo.Style.Add("width", "5%")
            cellNo.Text = "<b>No</b>"
            RowHead.Controls.Add(cellNo)

            Dim cellNoText As New Web.UI.WebControls.TableCell
            cellNoText.Style.Add("width", "30%")
            cellNoText.Text = "<b></b>"
            RowHead.Controls.Add(cellNoText)


            ' The header row must be added before any group or question rows, because the rows are
            ' rendered in the order they are added.
            oTable.Controls.Add(RowHead)

            ' No header rows are added after this point. An empty or missing group table leaves
            ' the header row and the General section.
            Dim objTableGroup As DataTable = objTheater.GetCheckListGroup("TH", "POSOPCHK", "")
            ' Both Nothing and a table with zero rows skip the group sections and go straight to
            ' the General query.
            If Not IsNothing(objTableGroup) AndAlso objTableGroup.Rows.Count > 0 Then
                For i = 0 To objTableGroup.Rows.Count - 1

                    Dim RowGroup As New Web.UI.WebControls.TableRow

                    Dim cellGroupText As New Web.UI.WebControls.TableCell
                    ' A span of 6 lets the group title run across all six header columns.
                    cellGroupText.ColumnSpan = 6
                    cellGroupText.Style.Add("padding", "2px")
                    cellGroupText.Style.Add("font-size", "12px")
                    cellGroupText.Style.Add("text-align", "left")
                    cellGroupText.Style.Add("background-color", "#CBC2C2")
                    cellGroupText.Text = "<b>" & objTableGroup.Rows(i)("CGC_DESC") & "</b>"
                    RowGroup.Controls.Add(cellGroupText)

                    oTable.Controls.Add(RowGroup)

                    ' Each group's questions are filtered to those whose CCN_SLNO is mapped to the
                    ' group's CG_CODE in CHKLISTGROUPMAPPING. Single quotes in the code are
                    ' doubled so the value stays inside its SQL string literal.
                    Dim objCheckTable As DataTable = objTheater.GetCheckList("TH", Request.Item("Tbslno"), "POSOPCHK", " and COMMONCHECKLIST.CCN_SLNO in(select CHKLISTGROUPMAPPING.CCN_SLNO from CHKLISTGROUPMAPPING where CG_CODE='" & objTableGroup.Rows(i)("CG_CODE").ToString.Replace("'", "''") & "')  ")
                    ' A Nothing result adds the group title row with no questions under it.
                    If Not IsNothing(objCheckTable) Then
                        ' Both j and SLNO are declared inside the group loop, so they start again
                        ' at 0 for every group. Each group's serial numbers therefore begin at 1.
                        Dim j As Integer = 0
                        Dim SLNO = 0
                        For Each rowTable As DataRow In objCheckTable.Rows

                            SLNO = SLNO + 1
                            Dim RowQuest As New Web.UI.WebControls.TableRow

                            Dim cellSLNO As New Web.UI.WebControls.TableCell
                            cellSLNO.Style.Add("width", "4%")
                            ' SLNO is increased before the cell is filled, so the first question
                            ' shows 1 and not 0.
                            cellSLNO.Text = SLNO.ToString
                            RowQuest.Controls.Add(cellSLNO)

                            Dim cellCheckText As New Web.UI.WebControls.TableCell
                            cellCheckText.Style.Add("width", "32%")
                            cellCheckText.Attributes.Add("valign", "top")
                            Dim chklistlabel = New Web.UI.WebControls.Label
                            chklistlabel.Text = rowTable("CCC_DESC").ToString
                            cellCheckText.Controls.Add(chklistlabel)
                            Dim hidChkListSlno = New Web.UI.HtmlControls.HtmlInputHidden
                            ' The _i_j suffix ties together the hidden serial, the two checkboxes
                            ' and the two text areas of one question. For example, the third
                            ' question of the second group gets _1_2.
                            hidChkListSlno.ID = "hidQuestSlno_" & i & "_" & j
                            ' The hidden field carries the question's CCN_SLNO with the row, so
                            ' each answer control can be matched to its checklist item by the
                            ' shared suffix.
                            hidChkListSlno.Value = rowTable("CCN_SLNO").ToString
                            cellCheckText.Controls.Add(hidChkListSlno)
                            RowQuest.Controls.Add(cellCheckText)

                            Dim cellYesCheck As New Web.UI.WebControls.TableCell
                            cellYesCheck.Style.Add("width", "5%")
                            cellYesCheck.Attributes.Add("valign", "top")
                            Dim chkYesQuest = New Web.UI.HtmlControls.HtmlInputCheckBox
                            chkYesQuest.ID = "chkYesQuest_" & i & "_" & j
                            ' The Yes box is checked only when TBC_ANSWER is exactly "Y". A null
                            ' answer or any other value leaves it unchecked.
                            If Not IsDBNull(rowTable("TBC_ANSWER")) Then
                                If rowTable("TBC_ANSWER") = "Y" Then
                                    chkYesQuest.Checked = True
                                Else
                                    chkYesQuest.Checked = False
                                End If
                            Else
                                chkYesQuest.Checked = False
                            End If

                            ' Every Yes checkbox carries the class clsYes and every No checkbox
                            ' the class clsNo, so all boxes of one side can be selected together
                            ' in the page's markup.
                            chkYesQuest.Attributes.Add("class", "clsYes")
                            cellYesCheck.Controls.Add(chkYesQuest)
                            RowQuest.Controls.Add(cellYesCheck)

                            Dim cellYesQuestText As New Web.UI.WebControls.TableCell
                            cellYesQuestText.Style.Add("width", "30%")
                            cellYesQuestText.Attributes.Add("valign", "top")
                            ' The div is always added, even when it is empty, so every row has the
                            ' same six cells.
                            Dim divYes = New Web.UI.HtmlControls.HtmlGenericControl("div")
                            divYes.Attributes.Add("class", "DivYesQuest")
                            ' The Yes label and text area are created only when CCC_YESQUEST is
                            ' not null and still has text after trimming. A question without a Yes
                            ' prompt gets an empty div.
                            If Not IsDBNull(rowTable("CCC_YESQUEST")) AndAlso rowTable("CCC_YESQUEST").ToString.Trim.Length > 0 Then

                                Dim lblYesQuest = New Web.UI.WebControls.Label
                                lblYesQuest.Text = rowTable("CCC_YESQUEST").ToString
                                lblYesQuest.Attributes.Add("class", "lblYesQuest")
                                divYes.Controls.Add(lblYesQuest)
                                divYes.Controls.Add(New LiteralControl("<br/>"))
                                Dim txtYesAns = New Web.UI.HtmlControls.HtmlTextArea()
                                ' The text area is filled with any stored TBC_YESANS. A null value
                                ' leaves it blank.
                                txtYesAns.ID = "txtYesAnswer_" & i & "_" & j
                                If Not IsDBNull(rowTable("TBC_YESANS")) Then
                                    txtYesAns.Value = rowTable("TBC_YESANS")
                                End If
                                divYes.Controls.Add(txtYesAns)

                            End If
                            ' The Yes area stays visible only when the stored answer is "Y".
                            ' Otherwise an inline display:none hides it, so an unanswered question
                            ' shows both checkboxes unchecked and both follow-up areas hidden.
                            If Not IsDBNull(rowTable("TBC_ANSWER")) Then
                                If rowTable("TBC_ANSWER") = "Y" Then
                                Else
                                    divYes.Style.Add("display", "none")
                                End If
                            Else
                                divYes.Style.Add("display", "none")
                            End If

                            cellYesQuestText.Controls.Add(divYes)
                            RowQuest.Controls.Add(cellYesQuestText)

                            Dim cellNoCheck As New Web.UI.WebControls.TableCell
                            cellNoCheck.Style.Add("width", "5%")
                            cellNoCheck.Attributes.Add("valign", "top")
                            Dim chkNoQuest = New Web.UI.HtmlControls.HtmlInputCheckBox
                            chkNoQuest.ID = "chkNoQuest_" & i & "_" & j
                            ' This mirrors the Yes test: the No box is checked only for an exact
                            ' "N".
                            If Not IsDBNull(rowTable("TBC_ANSWER")) Then
                                If rowTable("TBC_ANSWER") = "N" Then
                                    chkNoQuest.Checked = True
                                Else
                                    chkNoQuest.Checked = False
                                End If
                            Else
                                chkNoQuest.Checked = False
                            End If

                            chkNoQuest.Attributes.Add("class", "clsNo")
                            cellNoCheck.Controls.Add(chkNoQuest)
                            RowQuest.Controls.Add(cellNoCheck)

                            Dim cellNoQuestText As New Web.UI.WebControls.TableCell
                            cellNoQuestText.Style.Add("width", "30%")
                            cellNoQuestText.Attributes.Add("valign", "top")
                            Dim divNo = New Web.UI.HtmlControls.HtmlGenericControl("div")
                            divNo.Attributes.Add("class", "DivNoQuest")
                            ' The No prompt follows the same null-or-blank rule as the Yes prompt.
                            If Not IsDBNull(rowTable("CCC_NOQUEST")) AndAlso rowTable("CCC_NOQUEST").ToString.Trim.Length > 0 Then
                                Dim lblNoQuest = New Web.UI.WebControls.Label
                                lblNoQuest.Text = rowTable("CCC_NOQUEST").ToString
                                lblNoQuest.Attributes.Add("class", "lblNoQuest")
                                ' Here the line break comes before the label, and the text area
                                ' follows the label on the same line. In the Yes area the break
                                ' comes after the label instead.
                                divNo.Controls.Add(New LiteralControl("<br/>"))
                                divNo.Controls.Add(lblNoQuest)

                                Dim txtNoAns = New Web.UI.HtmlControls.HtmlTextArea
                                ' This ID has no underscore between the prefix and i, so group
                                ' index 1 and question 0 give "TBC_NOANS1_0", unlike the other
                                ' controls' "_1_0" pattern.
                                txtNoAns.ID = "TBC_NOANS" & i & "_" & j
                                If Not IsDBNull(rowTable("TBC_NOANS")) Then
                                    txtNoAns.Value = rowTable("TBC_NOANS")
                                End If
                                divNo.Controls.Add(txtNoAns)

                            End If
                            ' The No area stays visible only when the stored answer is "N", and it
                            ' is hidden for null or any other value.
                            If Not IsDBNull(rowTable("TBC_ANSWER")) Then
                                If rowTable("TBC_ANSWER") = "N" Then
                                Else
                                    divNo.Style.Add("display", "none")
                                End If
                            Else
                                divNo.Style.Add("display", "none")
                            End If
                            cellNoQuestText.Controls.Add(divNo)
                            RowQuest.Controls.Add(cellNoQuestText)
                            oTable.Controls.Add(RowQuest)

                            ' j advances only after a row is complete, so all controls in one row
                            ' share the same suffix.
                            j = j + 1
                        Next

                    End If
                Next
            End If
                ' The subquery lists every active TH/POSOPCHK question that appears in at least
                ' one group mapping. DISTINCT collapses a question that is mapped to several
                ' groups.
                Dim strselectchk As String
                strselectchk = "SELECT distinct CHKLISTGROUPMAPPING.CCN_SLNO"
                strselectchk += "                FROM CHKLISTGROUPMAPPING, COMMONCHECKLIST "
                strselectchk += "                WHERE CHKLISTGROUPMAPPING.CCN_SLNO = COMMONCHECKLIST.CCN_SLNO "
                strselectchk += "   AND COMMONCHECKLIST.CCC_CHECKLISTID = 'POSOPCHK'"
                strselectchk += "   AND CCC_MODULECODE = 'TH'"
                strselectchk += "   AND CCC_STATUS = 'Y'"
                ' NOT IN keeps only the questions that no group mapping contains, and these form
                ' the General section. The call uses the same module, record and checklist ID as
                ' the group queries.
                Dim objTableGen As DataTable = objTheater.GetCheckList("TH", Request.Item("Tbslno"), "POSOPCHK", " and COMMONCHECKLIST.CCN_SLNO not in(" & strselectchk.Trim & ")  ")
                ' This section runs after the group check, so General rows are drawn whether or
                ' not any group exists.
                If objTableGen.Rows.Count > 0 Then
                    ' The General title row uses the same styling and column span as the group
                    ' title rows. Only its fixed text differs.
                    Dim RowGroup As New Web.UI.WebControls.TableRow
                    Dim cellGroupText As New Web.UI.WebControls.TableCell
                    cellGroupText.ColumnSpan = 6
                    cellGroupText.Style.Add("padding", "2px")
                    cellGroupText.Style.Add("font-size", "12px")
                    cellGroupText.Style.Add("text-align", "left")
                    cellGroupText.Style.Add("background-color", "#CBC2C2")
                    cellGroupText.Text = "<b>General</b>"
                    RowGroup.Controls.Add(cellGroupText)

                    oTable.Controls.Add(RowGroup)
                    ' j and SLNO start again at 0 for the General section, so its serial numbers
                    ' begin at 1 like a group's.
                    Dim j As Integer = 0
                    Dim SLNO = 0
                    For Each rowTable In objTableGen.Rows

                        SLNO = SLNO + 1
                        Dim RowQuest As New Web.UI.WebControls.TableRow

                        Dim cellSLNO As New Web.UI.WebControls.TableCell
                        cellSLNO.Style.Add("width", "4%")
                        cellSLNO.Text = SLNO.ToString
                        RowQuest.Controls.Add(cellSLNO)

                        Dim cellCheckText As New Web.UI.WebControls.TableCell
                        cellCheckText.Style.Add("width", "32%")
                        cellCheckText.Attributes.Add("valign", "top")
                        Dim chklistlabel = New Web.UI.WebControls.Label
                        chklistlabel.Text = rowTable("CCC_DESC").ToString
                        cellCheckText.Controls.Add(chklistlabel)

                        Dim hidChkListSlno = New Web.UI.HtmlControls.HtmlInputHidden
                        ' After the For loop, i holds the number of groups, and it is 0 when there
                        ' are none. With two groups, the first General row gets the suffix _2_0
                        ' and the second gets _3_1, because i and j both advance per row.
                        hidChkListSlno.ID = "hidQuestSlno_" & i & "_" & j
                        hidChkListSlno.Value = rowTable("CCN_SLNO").ToString
                        cellCheckText.Controls.Add(hidChkListSlno)

                        RowQuest.Controls.Add(cellCheckText)

                        Dim cellYesCheck As New Web.UI.WebControls.TableCell
                        cellYesCheck.Style.Add("width", "5%")
                        cellYesCheck.Attributes.Add("valign", "top")
                        Dim chkYesQuest = New Web.UI.HtmlControls.HtmlInputCheckBox
                        chkYesQuest.ID = "chkYesQuest_" & i & "_" & j
                        If Not IsDBNull(rowTable("TBC_ANSWER")) Then
                            If rowTable("TBC_ANSWER") = "Y" Then
                                chkYesQuest.Checked = True
                            Else
                                chkYesQuest.Checked = False
                            End If
                        Else
                            chkYesQuest.Checked = False
                        End If

                        chkYesQuest.Attributes.Add("class", "clsYes")
                        cellYesCheck.Controls.Add(chkYesQuest)
                        RowQuest.Controls.Add(cellYesCheck)

                        Dim cellYesQuestText As New Web.UI.WebControls.TableCell
                        cellYesQuestText.Style.Add("width", "30%")
                        cellYesQuestText.Attributes.Add("valign", "top")
                        Dim divYes = New Web.UI.HtmlControls.HtmlGenericControl("div")
                        divYes.Attributes.Add("class", "DivYesQuest")
                        ' The nested checks give the same result as the group section's combined
                        ' test: a prompt is shown only when it is non-null and not blank.
                        If Not IsDBNull(rowTable("CCC_YESQUEST")) Then
                            If rowTable("CCC_YESQUEST").ToString.Trim.Length > 0 Then

                                Dim lblYesQuest = New Web.UI.WebControls.Label
                                lblYesQuest.Text = rowTable("CCC_YESQUEST").ToString
                                lblYesQuest.Attributes.Add("class", "lblYesQuest")
                                divYes.Controls.Add(lblYesQuest)
                                divYes.Controls.Add(New LiteralControl("<br/>"))

                                Dim txtYesAns = New Web.UI.HtmlControls.HtmlTextArea()
                                txtYesAns.ID = "txtYesAnswer_" & i & "_" & j
                                If Not IsDBNull(rowTable("TBC_YESANS")) Then
                                    txtYesAns.Value = rowTable("TBC_YESANS")
                                End If
                                divYes.Controls.Add(txtYesAns)
                            End If
                        End If
                        If Not IsDBNull(rowTable("TBC_ANSWER")) Then
                            If rowTable("TBC_ANSWER") = "Y" Then
                            Else
                                divYes.Style.Add("display", "none")
                            End If
                        Else
                            divYes.Style.Add("display", "none")
                        End If

                        cellYesQuestText.Controls.Add(divYes)
                        RowQuest.Controls.Add(cellYesQuestText)

                        Dim cellNoCheck As New Web.UI.WebControls.TableCell
                        cellNoCheck.Style.Add("width", "5%")
                        cellNoCheck.Attributes.Add("valign", "top")
                        Dim chkNoQuest = New Web.UI.HtmlControls.HtmlInputCheckBox
                        chkNoQuest.ID = "chkNoQuest_" & i & "_" & j
                        If Not IsDBNull(rowTable("TBC_ANSWER")) Then
                            If rowTable("TBC_ANSWER") = "N" Then
                                chkNoQuest.Checked = True
                            Else
                                chkNoQuest.Checked = False
                            End If
                        Else
                            chkNoQuest.Checked = False
                        End If

                        chkNoQuest.Attributes.Add("class", "clsNo")
                        cellNoCheck.Controls.Add(chkNoQuest)
                        RowQuest.Controls.Add(cellNoCheck)


                        Dim cellNoQuestText As New Web.UI.WebControls.TableCell
                        cellNoQuestText.Style.Add("width", "30%")
                        cellNoQuestText.Attributes.Add("valign", "top")
                        Dim divNo = New Web.UI.HtmlControls.HtmlGenericControl("div")
                        divNo.Attributes.Add("class", "DivNoQuest")
                        If Not IsDBNull(rowTable("CCC_NOQUEST")) Then
                            If rowTable("CCC_NOQUEST").ToString.Trim.Length > 0 Then
                                Dim lblNoQuest = New Web.UI.WebControls.Label
                                lblNoQuest.Text = rowTable("CCC_NOQUEST").ToString
                                lblNoQuest.Attributes.Add("class", "lblNoQuest")
                                ' In this section the label and text area are added with no line
                                ' break at all.
                                divNo.Controls.Add(lblNoQuest)

                                Dim txtNoAns = New Web.UI.HtmlControls.HtmlTextArea
                                ' This uses the same unseparated prefix pattern as the group
                                ' section. With i at 2 and j at 0, the ID is "TBC_NOANS2_0".
                                txtNoAns.ID = "TBC_NOANS" & i & "_" & j
                                If Not IsDBNull(rowTable("TBC_NOANS")) Then
                                    txtNoAns.Value = rowTable("TBC_NOANS")
                                End If
                                divNo.Controls.Add(txtNoAns)

                            End If
                        End If
                        If Not IsDBNull(rowTable("TBC_ANSWER")) Then
                            If rowTable("TBC_ANSWER") = "N" Then
                            Else
                                divNo.Style.Add("display", "none")
                            End If
                        Else
                            divNo.Style.Add("display", "none")
                        End If
                        cellNoQuestText.Controls.Add(divNo)
                        RowQuest.Controls.Add(cellNoQuestText)
                        oTable.Controls.Add(RowQuest)
                        ' j counts rows within the General section.
                        j = j + 1
                        ' i is increased here as well, so each General row's suffix advances in
                        ' both positions.
                        i = i + 1
                    Next


                End If


            ' The table reaches the page only if every query and row built without an exception.
            plhChkList.Controls.Add(oTable)
        Catch ex As Exception
            ' The log entry records the method name, the exception message and the raw request
            ' URL, and passes the exception object along with it.
            _genFun.AddToLogFile("Method : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            ' Sends a client call to ShowError so the user sees a generic error while the
            ' checklist area stays empty.
            _genFun.RunScript(Me, "ShowError('Error','Error  ');", True)
        End Try
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The session check runs on every request, postbacks included, before any drawing is done.
        _genFun.CheckSession()

        ' DrawTable runs only on the first request. On a postback this handler does not rebuild
        ' the dynamic table.
        If Not IsPostBack Then
            DrawTable()
        End If
    End Sub

End Class
