Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports System.Web
Imports System.Web.HttpContext
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Partial Class EMR_RadiologyOrderingMaster
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Shared helper for this page's session check, error pop-ups and log writes; the GenFunction
    ''' instance is created again for each request along with the page.
    ''' </summary>
    Private _genFun As GenFunction = New GenFunction
    ''' <summary>
    ''' Set to 1 only by a successful insert in SaveRadiologyDetails, and read by btncheck_Click to
    ''' decide whether to reset the form. Because the page object is rebuilt on every postback, it
    ''' starts at 0 each time.
    ''' </summary>
    Dim flag As Integer = 0
    ''' <summary>
    ''' The session is checked on every request. Only the first load runs the client Setwindow
    ''' script and binds the empty list; on postbacks the repeater items are rebuilt from view
    ''' state, so the handlers can still read their hidden inputs.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        _genFun.CheckSession()
        If Not IsPostBack Then
            _genFun.RunScript(Me, "Setwindow()", False)
            FillRepeater()
        End If
    End Sub

    ''' <summary>
    ''' Page-local script helper. The key joins a timestamp in seconds with a random number, so
    ''' several calls in one request get distinct keys and are not dropped as duplicates. The flag
    ''' here wraps the script in a jQuery ready handler, while RegisterClientScriptBlock still adds
    ''' the script tags itself.
    ''' </summary>
    Private Sub RunScript(ByVal Script As String, Optional ByVal addScriptTag As Boolean = False)
        If (addScriptTag) Then
            Script = "$(document).ready(function() {   " + Script + "});"
        End If
        ScriptManager.RegisterClientScriptBlock(Me, Me.GetType(), DateTime.Now.ToString("yyyyMMddHHmmss") + CStr(Rnd(1500)), Script, True)
    End Sub

    ''' <summary>
    ''' Binds a table with columns and no rows, so the repeater renders only its header and footer
    ''' entry row. The column names must match the item template's bindings, because every command
    ''' in RptrRadDetailsEntry_ItemCommand rebinds from a table built the same way.
    ''' </summary>
    Private Sub FillRepeater()
        Dim dt1 As New DataTable()
        dt1.Columns.Add("Slno")
        dt1.Columns.Add("Organ")
        dt1.Columns.Add("OrganCode")
        dt1.Columns.Add("Position")
        dt1.Columns.Add("PositionCode")
        dt1.Columns.Add("Cancelled")
        dt1.Columns.Add("ProDescript")
        dt1.Columns.Add("PEC_Allowduplicate")
        dt1.Columns.Add("PO_CODE")
        dt1.Columns.Add("PD_CODE")
        RptrRadDetailsEntry.DataSource = dt1
        RptrRadDetailsEntry.DataBind()
    End Sub

    ''' <summary>
    ''' The list has no server-side store. Each command reads the hidden inputs of every rendered
    ''' item, rebuilds a DataTable from them and binds it again. The footer entry row is reached as
    ''' the last child control of the repeater, and its first child holds the entry fields.
    ''' </summary>
    Protected Sub RptrRadDetailsEntry_ItemCommand(source As Object, e As RepeaterCommandEventArgs) Handles RptrRadDetailsEntry.ItemCommand

        ' Unlike FillRepeater's table, this one also carries ItemSlno and PON_TotalViews, which
        ' the item template reads back through hdnItemId and hdnTotalviews.
        Dim odt1 As New DataTable()
        Dim prow As DataRow
        Dim i As Integer
        Dim novrecord As Integer = 0
        Dim NxtSlno As Integer = 0
        Dim objgenfunction As GenFunction
        Dim rob As New RadiologyResultBLL

        objgenfunction = New GenFunction
        odt1.Columns.Add("Slno")
        odt1.Columns.Add("ItemSlno")
        odt1.Columns.Add("Organ")
        odt1.Columns.Add("OrganCode")
        odt1.Columns.Add("Position")
        odt1.Columns.Add("PositionCode")
        odt1.Columns.Add("ProDescript")
        odt1.Columns.Add("Cancelled")
        odt1.Columns.Add("PON_TotalViews")
        odt1.Columns.Add("PEC_Allowduplicate")
        odt1.Columns.Add("PO_CODE")
        odt1.Columns.Add("PD_CODE")

        Select Case e.CommandName
            Case "AddItem"
                Dim con1 As Control
                ' The footer is the repeater's last control, and its first child is the container
                ' that FindControl searches for the entry inputs.
                con1 = RptrRadDetailsEntry.Controls(RptrRadDetailsEntry.Controls.Count - 1).Controls(0)

                If CType(con1.FindControl("txtRadOrganDetails"), HtmlInputText).Value.Trim() = "" Then
                    objgenfunction.RunScript(Me, "ShowError('Warning','View cannot be blank');", False)
                    con1.FindControl("txtRadOrganDetails").Focus()
                    Exit Sub
                End If

                If CType(con1.FindControl("txtRadProcedure"), HtmlInputText).Value.Trim() = "" Then
                    objgenfunction.RunScript(Me, "ShowError('Warning','CPT description cannot be blank');", False)
                    con1.FindControl("txtRadProcedure").Focus()
                    Exit Sub
                End If

                ' After trimming, a view made of a single apostrophe is rejected. Quotes elsewhere
                ' are doubled before they reach the DataTable filters below.
                If CType(con1.FindControl("txtRadOrganDetails"), HtmlInputText).Value.Trim() = "'" Then
                    objgenfunction.RunScript(Me, "ShowError('Warning','Enter valid view');", False)
                    con1.FindControl("txtRadOrganDetails").Focus()
                    Exit Sub
                End If

                con1 = Nothing
                Dim tmpRpt As Repeater
                tmpRpt = RptrRadDetailsEntry
                odt1.Clear()

                ' Copies the current items into odt1 in display order, numbering Slno from 1, so
                ' the Select calls below can test for duplicates against what is on screen.
                For i = 0 To RptrRadDetailsEntry.Items.Count - 1
                    prow = odt1.NewRow()
                    NxtSlno = NxtSlno + 1
                    prow("Slno") = NxtSlno
                    prow("Organ") = CType(tmpRpt.Items(i).FindControl("hdnOrgan"), HtmlInputHidden).Value
                    prow("ItemSlno") = CType(tmpRpt.Items(i).FindControl("hdnItemId"), HtmlInputHidden).Value
                    prow("Position") = CType(tmpRpt.Items(i).FindControl("hdnPosition"), HtmlInputHidden).Value
                    prow("ProDescript") = CType(tmpRpt.Items(i).FindControl("hdnProcedure"), HtmlInputHidden).Value
                    prow("Cancelled") = CType(tmpRpt.Items(i).FindControl("hdnCancelled"), HtmlInputHidden).Value
                    prow("PON_TotalViews") = CType(tmpRpt.Items(i).FindControl("hdnTotalviews"), HtmlInputHidden).Value
                    prow("PEC_Allowduplicate") = CType(tmpRpt.Items(i).FindControl("hdnduplicate"), HtmlInputHidden).Value
                    prow("PO_CODE") = CType(tmpRpt.Items(i).FindControl("hdnPoCode"), HtmlInputHidden).Value
                    prow("PD_CODE") = CType(tmpRpt.Items(i).FindControl("hdnProCode"), HtmlInputHidden).Value
                    odt1.Rows.Add(prow)
                Next
                tmpRpt = Nothing
                Dim con As Control
                con = RptrRadDetailsEntry.Controls(RptrRadDetailsEntry.Controls.Count - 1).Controls(0)
                ' EditRow puts the edited item's id into hidFootItemId. When that id matches a
                ' row, prow points at the existing row and the assignments below overwrite it in
                ' place. For example, editing item "3" updates row 3 and adds nothing new.
                If odt1.Select("ItemSlno='" & CType(con.FindControl("hidFootItemId"), HtmlInputHidden).Value & "'").Count <> 0 Then
                    prow = odt1.Select("ItemSlno='" & CType(con.FindControl("hidFootItemId"), HtmlInputHidden).Value & "'").FirstOrDefault
                Else
                    ' For a new entry, both the hidden organ code and the typed organ text are
                    ' checked against the Organ column for the selected position. With Organ
                    ' "Knee" and Position "L" already listed, adding Knee/L again shows "View
                    ' already added". Single quotes are doubled to suit DataTable filter syntax.
                    If odt1.Select("Organ='" & CType(con.FindControl("hidFootOrganCode"), HtmlInputHidden).Value.Replace("'", "''") & "'" & " and Position='" & CType(con.FindControl("optOrganSpec"), HtmlSelect).Value.Replace("'", "''") & "'").Count = 0 Then
                        If odt1.Select("Organ='" & CType(con.FindControl("txtRadOrganDetails"), HtmlInputText).Value.Replace("'", "''") & "'" & " and Position='" & CType(con.FindControl("optOrganSpec"), HtmlSelect).Value.Replace("'", "''") & "'").Count = 0 Then
                            prow = odt1.NewRow()
                            NxtSlno = NxtSlno + 1
                            prow("Slno") = NxtSlno
                            ' novrecord stays 0 in this method, so a newly added row's ItemSlno is
                            ' 1.
                            prow("ItemSlno") = novrecord + 1
                        Else
                            objgenfunction.RunScript(Me, "ShowError('Warning','View already added');", False)

                            con.FindControl("txtRadOrganDetails").Focus()
                            Exit Sub
                        End If
                    Else
                        objgenfunction.RunScript(Me, "ShowError('Warning','View already added');", False)
                        con.FindControl("txtRadOrganDetails").Focus()
                        Exit Sub
                    End If
                End If

                ' A typed procedure description is not enough on its own; the hidden procedure
                ' code must also be filled, or nothing is added.
                If CType(con.FindControl("hidFootProcedure"), HtmlInputHidden).Value = "" Then
                    objgenfunction.RunScript(Me, "ShowError('Warning','Please enter a valid procedure');", False)
                    con.FindControl("txtRadProcedure").Focus()
                    Exit Sub
                End If
                prow("Organ") = CType(con.FindControl("txtRadOrganDetails"), HtmlInputText).Value
                prow("OrganCode") = CType(con.FindControl("hidFootOrganCode"), HtmlInputHidden).Value
                prow("Position") = CType(con.FindControl("optOrganSpec"), HtmlSelect).Value
                prow("ProDescript") = CType(con.FindControl("txtRadProcedure"), HtmlInputText).Value
                prow("PON_TotalViews") = CType(con.FindControl("txttotalViews"), HtmlInputText).Value
                ' Stored as the Y/N flag that each item's hdnduplicate carries and that EditRow
                ' turns back into the checkbox state.
                prow("PEC_Allowduplicate") = IIf(CType(con.FindControl("chkfootduplicate"), HtmlInputCheckBox).Checked = "true", "Y", "N")
                prow("PO_CODE") = CType(con.FindControl("hidFootOrgan"), HtmlInputHidden).Value
                prow("PD_CODE") = CType(con.FindControl("hidFootProcedure"), HtmlInputHidden).Value
                prow("Cancelled") = "0"
                ' The row is added only if no row has the same organ and position and no
                ' ProDescript equals the footer's procedure code. For an edited row, prow is
                ' already in odt1 and now matches its own filters, so Add is skipped; adding a row
                ' that already belongs to the table would throw.
                If (odt1.Select("Organ='" & CType(con.FindControl("hidFootOrganCode"), HtmlInputHidden).Value.Replace("'", "''") & "'" & " and Position='" & CType(con.FindControl("optOrganSpec"), HtmlSelect).Value.Replace("'", "''") & "'").Count = 0 AndAlso odt1.Select("Organ='" & CType(con.FindControl("txtRadOrganDetails"), HtmlInputText).Value.Replace("'", "''") & "'" & " and Position='" & CType(con.FindControl("optOrganSpec"), HtmlSelect).Value.Replace("'", "''") & "'").Count = 0) And odt1.Select("ProDescript='" & CType(con.FindControl("hidFootProcedure"), HtmlInputHidden).Value.Replace("'", "''") & "'").Count = 0 Then
                    odt1.Rows.Add(prow)
                End If

                con = Nothing

                ' AcceptChanges marks every row as unchanged. Binding then regenerates all items,
                ' including their hidden inputs, from odt1.
                odt1.AcceptChanges()
                RptrRadDetailsEntry.DataSource = odt1
                RptrRadDetailsEntry.DataBind()
                RptrRadDetailsEntry.Controls(RptrRadDetailsEntry.Controls.Count - 1).Controls(0).FindControl("txtRadOrganDetails").Focus()
                ' The selector targets the footer organ box by its rendered client id, so the box
                ' regains focus and its click behaviour after the rebind.
                RunScript("$('#RptrRadDetailsEntry_txtRadOrganDetails').click();")
                ViewState("Added") = "Y"

            ' Edit does not rebind. It copies the chosen item's hidden values into the footer
            ' fields and sets hdnMode to "E", and the next AddItem finds hidFootItemId and updates
            ' that row.
            Case "EditRow"
                hdnMode.Value = "E"
                Dim tmpRpt As Repeater
                tmpRpt = RptrRadDetailsEntry
                odt1.Clear()
                For j As Integer = 0 To RptrRadDetailsEntry.Items.Count - 1
                    ' Every item is checked. If two items share the same id, the later one's
                    ' values end up in the footer.
                    If (e.CommandArgument = CType(tmpRpt.Items(j).FindControl("hdnItemId"), HtmlInputHidden).Value) Then
                        Dim con2 As Control
                        con2 = RptrRadDetailsEntry.Controls(RptrRadDetailsEntry.Controls.Count - 1).Controls(0)
                        CType(con2.FindControl("hidFootItemId"), HtmlInputHidden).Value = CType(RptrRadDetailsEntry.Items(j).FindControl("hdnItemId"), HtmlInputHidden).Value
                        CType(con2.FindControl("hidFootOrganCode"), HtmlInputHidden).Value = CType(RptrRadDetailsEntry.Items(j).FindControl("hdnOrgan"), HtmlInputHidden).Value
                        CType(con2.FindControl("hidFootOrgan"), HtmlInputHidden).Value = CType(RptrRadDetailsEntry.Items(j).FindControl("hdnPoCode"), HtmlInputHidden).Value
                        CType(con2.FindControl("hidFootPosition"), HtmlInputHidden).Value = CType(RptrRadDetailsEntry.Items(j).FindControl("hdnPosition"), HtmlInputHidden).Value
                        CType(con2.FindControl("txtRadOrganDetails"), HtmlInputText).Value = CType(RptrRadDetailsEntry.Items(j).FindControl("hdnOrgan"), HtmlInputHidden).Value
                        CType(con2.FindControl("optOrganSpec"), HtmlSelect).Value = CType(RptrRadDetailsEntry.Items(j).FindControl("hdnPosition"), HtmlInputHidden).Value
                        CType(con2.FindControl("txtRadProcedure"), HtmlInputText).Value = CType(RptrRadDetailsEntry.Items(j).FindControl("hdnProcedure"), HtmlInputHidden).Value
                        CType(con2.FindControl("hidFootProcedure"), HtmlInputHidden).Value = CType(RptrRadDetailsEntry.Items(j).FindControl("hdnProCode"), HtmlInputHidden).Value
                        CType(con2.FindControl("hidfoottotalviews"), HtmlInputHidden).Value = CType(RptrRadDetailsEntry.Items(j).FindControl("hdnTotalviews"), HtmlInputHidden).Value
                        CType(con2.FindControl("txttotalViews"), HtmlInputText).Value = CType(RptrRadDetailsEntry.Items(j).FindControl("hdnTotalviews"), HtmlInputHidden).Value
                        ' The Y/N flag becomes a "true" or "false" string, which VB converts to
                        ' the Boolean Checked property.
                        CType(con2.FindControl("chkfootduplicate"), HtmlInputCheckBox).Checked = IIf(CType(RptrRadDetailsEntry.Items(j).FindControl("hdnduplicate"), HtmlInputHidden).Value = "Y", "true", "false")
                        con2 = Nothing

                    End If
                Next
                tmpRpt = Nothing
                RptrRadDetailsEntry.Controls(RptrRadDetailsEntry.Controls.Count - 1).Controls(0).FindControl("txtRadOrganDetails").Focus()
                RunScript("$('#RptrRadDetailsEntry_txtRadOrganDetails').click();")

            ' Deletion keeps the row but sets Cancelled to "1". SaveRadiologyDetails later skips
            ' cancelled rows. The record is also removed through the data layer at once, using the
            ' header code in hdnRadDescript and the item's procedure and organ codes.
            Case "DeleteRow"
                Dim tmpRpt As Repeater
                tmpRpt = RptrRadDetailsEntry
                odt1.Clear()
                For j As Integer = 0 To RptrRadDetailsEntry.Items.Count - 1
                    ' Items whose id differs from the command argument are copied unchanged. The
                    ' "slno" spelling still resolves to the Slno column, because DataTable column
                    ' lookup falls back to a case-insensitive match.
                    If (e.CommandArgument <> CType(tmpRpt.Items(j).FindControl("hdnItemId"), HtmlInputHidden).Value) Then
                        prow = odt1.NewRow()
                        NxtSlno = NxtSlno + 1
                        prow("slno") = NxtSlno
                        prow("Organ") = CType(tmpRpt.Items(j).FindControl("hdnOrgan"), HtmlInputHidden).Value
                        prow("Position") = CType(tmpRpt.Items(j).FindControl("hdnPosition"), HtmlInputHidden).Value
                        prow("ProDescript") = CType(tmpRpt.Items(j).FindControl("hdnProcedure"), HtmlInputHidden).Value
                        prow("Cancelled") = CType(tmpRpt.Items(j).FindControl("hdnCancelled"), HtmlInputHidden).Value
                        prow("PON_TotalViews") = CType(tmpRpt.Items(j).FindControl("hdnTotalviews"), HtmlInputHidden).Value
                        prow("PEC_Allowduplicate") = CType(tmpRpt.Items(j).FindControl("hdnduplicate"), HtmlInputHidden).Value
                        prow("PO_CODE") = CType(tmpRpt.Items(j).FindControl("hdnPoCode"), HtmlInputHidden).Value
                        prow("PD_CODE") = CType(tmpRpt.Items(j).FindControl("hdnProCode"), HtmlInputHidden).Value
                        odt1.Rows.Add(prow)

                    Else
                        prow = odt1.NewRow()
                        NxtSlno = NxtSlno + 1
                        prow("slno") = NxtSlno
                        prow("Organ") = CType(tmpRpt.Items(j).FindControl("hdnOrgan"), HtmlInputHidden).Value
                        prow("Position") = CType(tmpRpt.Items(j).FindControl("hdnPosition"), HtmlInputHidden).Value
                        prow("ProDescript") = CType(tmpRpt.Items(j).FindControl("hdnProcedure"), HtmlInputHidden).Value
                        prow("Cancelled") = "1"
                        prow("PON_TotalViews") = CType(tmpRpt.Items(j).FindControl("hdnTotalviews"), HtmlInputHidden).Value
                        prow("PEC_Allowduplicate") = CType(tmpRpt.Items(j).FindControl("hdnduplicate"), HtmlInputHidden).Value
                        prow("PO_CODE") = CType(tmpRpt.Items(j).FindControl("hdnPoCode"), HtmlInputHidden).Value
                        prow("PD_CODE") = CType(tmpRpt.Items(j).FindControl("hdnProCode"), HtmlInputHidden).Value
                        ' If the data layer refuses the delete, the handler exits before
                        ' rebinding. The repeater then keeps showing its previous items from view
                        ' state.
                        If Not rob.DeleteRecord(hdnRadDescript.Value, CType(tmpRpt.Items(j).FindControl("hdnProCode"), HtmlInputHidden).Value, CType(tmpRpt.Items(j).FindControl("hdnPoCode"), HtmlInputHidden).Value) Then
                            objgenfunction.RunScript(Me, "ShowError('Warning','Cannot remove, Transaction exist');", False)
                            Exit Sub
                        End If
                        odt1.Rows.Add(prow)
                    End If
                Next
                tmpRpt = Nothing

                odt1.AcceptChanges()
                RptrRadDetailsEntry.DataSource = odt1
                RptrRadDetailsEntry.DataBind()
                RptrRadDetailsEntry.Controls(RptrRadDetailsEntry.Controls.Count - 1).Controls(0).FindControl("txtRadOrganDetails").Focus()
                RunScript("$('#RptrRadDetailsEntry_txtRadOrganDetails').click();")

            ' Only the two visible footer text boxes are emptied, on the client once the page is
            ' ready. The footer's hidden fields keep their values.
            Case "ClearRow"
                RunScript("$('#RptrRadDetailsEntry_txtRadOrganDetails').val('');$('#RptrRadDetailsEntry_txtRadProcedure').val('');", True)
                RptrRadDetailsEntry.Controls(RptrRadDetailsEntry.Controls.Count - 1).Controls(0).FindControl("txtRadOrganDetails").Focus()
                RunScript("$('#RptrRadDetailsEntry_txtRadOrganDetails').click();")
        End Select
    End Sub
    ''' <summary>
    ''' Returns True only when InsertRadiologyOrders succeeds. Every validation failure returns
    ''' False after showing a warning and moving focus. In the Catch branch nothing is returned
    ''' explicitly, so the function yields its default, False.
    ''' </summary>
    Private Function SaveRadiologyDetails() As Boolean
        Dim vo As New RadiologyOrderingDto
        Dim objroentry As New RadiologyResultBLL
        Dim viewItems As List(Of RadiologyItem) = New List(Of RadiologyItem)()
        Dim objGraphicalRadiologyBLL As New GraphicalRadiologyBLL

        Try

            ' This only registers a script that copies the canvas coordinates into hdnImgEditor
            ' when the response loads in the browser; it does not change any value read during
            ' this request.
            RunScript("$('#hdnImgEditor').val($('#canvasImgRadimage').attr('data-coords'));")

            If hdnRadType.Value = "" Then
                _genFun.RunScript(Me, "ShowError('Warning','Please select a radiology type');", False)
                txtRadType.Focus()
                Return False
            End If

            If txtRadDesc.Value = "" Then
                _genFun.RunScript(Me, "ShowError('Warning','Please enter a organ name');", False)
                txtRadDesc.Focus()
                Return False
            End If
            If txtRadShortName.Value = "" Then
                _genFun.RunScript(Me, "ShowError('Warning','Please enter a short name');", False)
                txtRadShortName.Focus()
                Return False
            End If

            ' Items.Count includes cancelled rows. A list with only cancelled rows therefore
            ' passes this check and saves an empty item list.
            If RptrRadDetailsEntry.Items.Count = 0 Then
                _genFun.RunScript(Me, "ShowError('Warning','Please add Organ details');", False)
                RptrRadDetailsEntry.Controls(RptrRadDetailsEntry.Controls.Count - 1).Controls(0).FindControl("txtRadOrganDetails").Focus()
                Return False
            End If

            ' The result is split on "|". With "Y|knee.png", imgChangeAllowed is "Y" and lastimg
            ' is "knee.png". With a plain "knee.png", only lastimg is set and imgChangeAllowed
            ' stays "".
            Dim strOrganExist As String = objGraphicalRadiologyBLL.CheckdataExist(hdnRadType.Value.Trim())
            Dim splitorganExist() As String = strOrganExist.Split("|")
            Dim lastimg As String = ""
            Dim imgChangeAllowed As String = ""
            If splitorganExist.Length > 1 Then
                lastimg = splitorganExist(1)
                imgChangeAllowed = splitorganExist(0)
            Else
                lastimg = splitorganExist(0)
            End If


            ' When an image change is allowed but the file differs from the stored one, the save
            ' stops and a confirmation dialog opens. Saving continues only on a later postback
            ' where confirm_value is not empty.
            If imgChangeAllowed = "Y" And Not lastimg = txtFilename.Value And confirm_value.Value = "" Then
                Dim lStr As String = ""
                lStr = "Image changed, All the marked positions will clear. Do you want to continue?"
                Me.divconfirmation.InnerText = lStr
                RunScript("$('#divconfirmation').text('" & lStr & "');")
                RunScript("ShowDialog();")
                Return False
            End If
            ' When a change is not allowed and a stored image exists, any different file name
            ' blocks the save.
            If Not imgChangeAllowed = "Y" And Not lastimg = txtFilename.Value And Not lastimg = "" Then
                _genFun.RunScript(Me, "ShowError('Warning','Transaction exist, Cannot change image');", False)
                txtRadType.Focus()
                Return False
            End If
            ' From here the confirmation has been used, so confirm_value is cleared on both the
            ' server and the client, and a later image change asks again.
            confirm_value.Value = "Yes"
            If confirm_value.Value <> "Yes" Then
                Return False
            Else
                RunScript("$('#confirm_value').val('');")
                confirm_value.Value = ""
            End If
            vo.Description = txtRadDesc.Value.Trim
            vo.Shortname = txtRadShortName.Value.Trim
            vo.RadType = hdnRadType.Value.Trim
            vo.Status = optRadStatus.Value.Trim
            vo.RadTypeDesc = txtRadType.Value.Trim
            ' Session("UserCode") must exist. If it does not, ToString throws, and the Catch below
            ' reports a save error.
            vo.User = Session("UserCode").ToString
            vo.Coords = txtCoords.Value
            vo.ClearPos = hdnPosClear.Value
            vo.FileName = txtFilename.Value
            vo.PECode = hdnRadDescript.Value
            Dim tmpRpt As Repeater
            tmpRpt = RptrRadDetailsEntry

            Dim itm As RadiologyItem
            ' Only items whose hdnCancelled is not "1" become RadiologyItem entries. Items
            ' soft-deleted in DeleteRow are therefore left out of the insert.
            For i As Integer = 0 To RptrRadDetailsEntry.Items.Count - 1
                itm = New RadiologyItem
                If CType(tmpRpt.Items(i).FindControl("hdnCancelled"), HtmlInputHidden).Value <> "1" Then
                    itm.OrganCode = CType(tmpRpt.Items(i).FindControl("hdnOrgan"), HtmlInputHidden).Value
                    itm.PositionCode = CType(tmpRpt.Items(i).FindControl("hdnPosition"), HtmlInputHidden).Value
                    itm.ProcedureDesc = CType(tmpRpt.Items(i).FindControl("hdnProcedure"), HtmlInputHidden).Value
                    ' Val reads only the leading number, so "3 views" gives 3, and an empty or
                    ' non-numeric value gives 0.
                    itm.TotalViews = CLng(Val(CType(tmpRpt.Items(i).FindControl("hdnTotalviews"), HtmlInputHidden).Value))
                    itm.DuplicateAllow = CType(tmpRpt.Items(i).FindControl("hdnduplicate"), HtmlInputHidden).Value
                    viewItems.Add(itm)
                End If
            Next
            tmpRpt = Nothing

            ' On success and on failure, hdnPosClear goes back to "N" and confirm_value is
            ' emptied, both in the server controls and through a client script. Only success sets
            ' flag for btncheck_Click.
            If objroentry.InsertRadiologyOrders(vo, viewItems) = True Then
                _genFun.RunScript(Me, "ShowError('Info','Data Saved')", False)
                flag = 1
                hdnPosClear.Value = "N"
                confirm_value.Value = ""
                RunScript("$('#hdnPosClear').val('N');$('#confirm_value').val('');")
                Return True
            Else
                _genFun.RunScript(Me, "ShowError('Error','Error While Saving')", False)
                hdnPosClear.Value = "N"
                confirm_value.Value = ""
                RunScript("$('#hdnPosClear').val('N');$('#confirm_value').val('');")
                Return False
            End If
        Catch ex As Exception
            ' Logs the method name, message and request URL, then resets the same fields as the
            ' failure branch.
            _genFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            _genFun.RunScript(Me, "ShowError('Error','Error While Saving')", False)
            hdnPosClear.Value = "N"
            confirm_value.Value = ""
            RunScript("$('#hdnPosClear').val('N');$('#confirm_value').val('');")
        End Try

    End Function
    ''' <summary>
    ''' The form is reset only after a successful save. The save button is enabled again on the
    ''' client in every case, so the user can retry after a warning.
    ''' </summary>
    Protected Sub btncheck_Click(sender As Object, e As EventArgs) Handles btncheck.ServerClick
        SaveRadiologyDetails()
        If flag = 1 Then
            Clear()
        End If
        RunScript("$('#btnRadDetSave').removeAttr('disabled')")
    End Sub
    ''' <summary>
    ''' Resets the header fields and preview image, removes the canvas and tool elements in the
    ''' browser, disables the New button and binds the empty list again.
    ''' </summary>
    Private Sub Clear()
        txtRadDesc.Value = ""
        txtRadShortName.Value = ""
        txtRadType.Value = ""
        optRadStatus.Value = "Y"
        hdnRadDescript.Value = ""
        hdnRadType.Value = ""
        ImgRadimage.Src = ""
        txtFilename.Value = ""
        RunScript("$('#canvasImgRadimage').remove();$('#btnRadDetNew').attr('disabled','disabled');")
        RunScript("$('#canvasBgImgRadimage').remove();")
        RunScript("$('#DivOtherTools').remove();")
        RunScript("$('#divTools').remove();")
        FillRepeater()
    End Sub
    ''' <summary>
    ''' Loads the saved items for the selected radiology type, header code and description. When no
    ''' header code is set yet and rows come back, the first row supplies the short name, status and
    ''' header code. That header code is then used to look up the image and its marked coordinates.
    ''' </summary>
    Private Sub GetRadiologyDetails()
        Dim robj As New RadiologyResultBLL
        Dim dt As New DataTable

        Dim dt2 As New DataTable
        Dim objSettingsBLL As New SettingsBLL
        Dim objHospitalSettingsDto As New HospitalSettingsDto
        Dim radtype As String
        Dim PECode As String
        radtype = hdnRadType.Value.Trim()
        PECode = hdnRadDescript.Value.Trim()
        ' Quotes in the description are doubled before it is passed to the lookup.
        dt = robj.GetRadiologyDetailsById(radtype, PECode, txtRadDesc.Value.Replace("'", "''"))

        RptrRadDetailsEntry.DataSource = dt
        RptrRadDetailsEntry.DataBind()
        If PECode.Trim = "" And dt.Rows.Count > 0 Then
            txtRadShortName.Value = dt.Rows(0)("PEC_ALIAS")
            optRadStatus.Value = dt.Rows(0)("PEC_STATUS")
            hdnRadDescript.Value = dt.Rows(0)("PE_CODE")
        End If
        RptrRadDetailsEntry.Controls(RptrRadDetailsEntry.Controls.Count - 1).Controls(0).FindControl("txtRadOrganDetails").Focus()
        RunScript("$('#RptrRadDetailsEntry_txtRadOrganDetails').click();")
        RunScript("clearcanvas();")
        txtCoords.Value = ""
        ' hdnRadDescript may have just been filled from the first detail row above, so this lookup
        ' can use a code that was not on the form before.
        dt2 = robj.GetRadiologyFileName(hdnRadDescript.Value, txtRadDesc.Value.Replace("'", "''"), hdnRadType.Value)
        If dt2.Rows.Count > 0 Then
            If Not IsDBNull(dt2.Rows(0)("PE_IMAGENAME")) Then
                objHospitalSettingsDto = objSettingsBLL.GetHospitalSettings()
                ImgRadimage.Src = objHospitalSettingsDto.WebImagePath & "\RadiologyImg\" & dt2.Rows(0)("PE_IMAGENAME")
                txtFilename.Value = dt2.Rows(0)("PE_IMAGENAME")
                If Not IsDBNull(dt2.Rows(0)("PEC_COORDINATE")) Then
                    ' The stored coordinates are JavaScript-encoded and wrapped in single quotes,
                    ' so they arrive as a string literal. For example, 10,20,30,40 becomes
                    ' draw('10,20,30,40'); a stored "0" becomes "'0'" and clears the canvas
                    ' instead.
                    txtCoords.Value = "'" & HttpUtility.JavaScriptStringEncode(dt2.Rows(0)("PEC_COORDINATE")) & "'"
                    If Not txtCoords.Value = "'0'" Then
                        RunScript("draw(" & txtCoords.Value & ");")
                    Else
                        RunScript("clearcanvas();")
                    End If
                Else
                    RunScript("clearcanvas();")
                End If
            End If
        Else
            RunScript("clearcanvas();")
        End If

    End Sub
    ''' <summary>
    ''' Loads the details for the current selection, then runs the client LoadImagePath script.
    ''' </summary>
    Protected Sub btnDummy_Click(sender As Object, e As EventArgs) Handles btnDummy.ServerClick
        GetRadiologyDetails()
        RunScript("LoadImagePath();")
    End Sub
    Protected Sub btnRadDetNew_Click(sender As Object, e As EventArgs) Handles btnRadDetNew.ServerClick
        Clear()
    End Sub
    ''' <summary>
    ''' Page method that builds an image map with one polygon area whose coords come straight from
    ''' paramData("Coords"). If that key is missing, the lookup throws, the Catch returns an empty
    ''' string, and the caller gets "".
    ''' </summary>
    <System.Web.Services.WebMethod()> _
    Public Shared Function GetImageMap(paramData As Dictionary(Of String, String)) As String
        Try
            Dim innerHtml As String = "<map name='map1'>"
            innerHtml &= "<area Organ='Head'  id='Head' shape='poly' value='100' "
            innerHtml &= " coords='" & paramData("Coords") & "'"
            innerHtml &= "  href='#' />"
            innerHtml &= "</map> "
            Return innerHtml
        Catch ex As Exception
            Return ""
        End Try

    End Function
    ''' <summary>
    ''' Accepts only gif, png, jpg, jpeg and bmp; the check is case-insensitive because the
    ''' extension is lower-cased. The file is saved to a temp folder, copied to the FTP image folder
    ''' from hospital settings and previewed from the temp copy. Its name goes into txtFilename,
    ''' which SaveRadiologyDetails compares with the stored image.
    ''' </summary>
    Protected Sub btAdd_Click(sender As Object, e As EventArgs) Handles btAdd.Click
        Dim objSettingsBLL As New SettingsBLL
        Dim objHospitalSettingsDto As New HospitalSettingsDto
        Try
            objHospitalSettingsDto = objSettingsBLL.GetHospitalSettings()
            Dim PicClass As String
            Dim pathName As String
            Dim filePath As String
            Dim destinationPath As String
            If ImageUpload.HasFile Then
                PicClass = System.IO.Path.GetExtension(ImageUpload.FileName).ToLower()
                If PicClass <> ".gif" And PicClass <> ".png" And PicClass <> ".jpg" And PicClass <> ".jpeg" And PicClass <> ".bmp" Then
                    RunScript("ShowError('Warning','Uploaded file type is not allowed');")
                    Exit Sub
                End If
                ' Server.MapPath(".") is the folder of this page, so the temp folder is
                ' Documents\Temp beside it, one level up.
                destinationPath = Server.MapPath(".") + "\..\Documents\Temp\"
                ImageUpload.SaveAs(destinationPath & ImageUpload.FileName)
                pathName = "RadiologyImg/"
                filePath = Server.MapPath(".") + "\..\Documents\Temp\" & ImageUpload.FileName
                ' The result is not used. The upload goes ahead whether or not the folder was just
                ' created.
                If FolderCreate(pathName, objHospitalSettingsDto.FtpUserName, objHospitalSettingsDto.FtpPassword, objHospitalSettingsDto.FtpImagePath, pathName) Then
                End If
                ' If the upload throws, the WebException rethrown by UploadFile lands in the Catch
                ' below, but the temp copy has already been saved.
                UploadFile(filePath, objHospitalSettingsDto.FtpImagePath & "/" & pathName & "/" & ImageUpload.FileName, objHospitalSettingsDto.FtpUserName, objHospitalSettingsDto.FtpPassword)
                ImgRadimage.Src = "..\Documents\Temp\" & ImageUpload.FileName
                txtFilename.Value = ImageUpload.FileName
            End If
        Catch ex As Exception
            _genFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            RunScript("ShowError('Error','Error While Uploading');")
        End Try
    End Sub
    ''' <summary>
    ''' Sends an FTP MKD for ftpPath/folder_name. A 550 reply whose text says the path was not
    ''' found, for a folder other than patientfolder, first creates patientfolder and then retries;
    ''' any other 550 is treated as an existing folder. Every return gives True, and only exceptions
    ''' other than WebException escape.
    ''' </summary>
    Private Function FolderCreate(ByVal folder_name As String, ByVal userName As String, ByVal pass As String, ByVal ftpPath As String, ByVal patientfolder As String) As Boolean
        Try
            Dim ftp_request As System.Net.FtpWebRequest
            ftp_request = System.Net.WebRequest.Create(ftpPath & "/" & folder_name)
            ftp_request.Credentials = New System.Net.NetworkCredential(userName, pass)
            ftp_request.Method = System.Net.WebRequestMethods.Ftp.MakeDirectory
            ftp_request.KeepAlive = False
            Dim folderresponse As System.Net.FtpWebResponse = ftp_request.GetResponse
            folderresponse.Close()
        Catch ex As System.Net.WebException
            ' ex.Response can be Nothing when no FTP reply arrived, which is why the close and the
            ' status check are null-guarded.
            Dim folderresponse As System.Net.FtpWebResponse = DirectCast(ex.Response, System.Net.FtpWebResponse)
            folderresponse?.Close()
            If folderresponse IsNot Nothing AndAlso folderresponse.StatusCode = Net.FtpStatusCode.ActionNotTakenFileUnavailable Then
                If InStr(folderresponse.StatusDescription, "The system cannot find the path specified") > 0 And folder_name <> patientfolder Then
                    If FolderCreate(patientfolder, userName, pass, ftpPath, patientfolder) Then
                        If FolderCreate(folder_name, userName, pass, ftpPath, patientfolder) Then
                            Return True
                        End If
                    Else
                        Return True
                    End If
                Else
                    Return True
                End If
            End If
            folderresponse?.Close()
            Dim objgenfunction As New GenFunction
            objgenfunction.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Reads the whole local file into memory and sends it in one passive, binary FTP STOR on a
    ''' connection that is not kept alive. ContentLength is set to the byte count. A WebException is
    ''' logged and rethrown, so btAdd_Click reports the failure.
    ''' </summary>
    Private Function UploadFile(ByVal SourceFile As String, ByVal FtpFileName As String, ByVal ftpUserName As String, ByVal ftpPassword As String) As Boolean
        Try

            Dim ftp_request As System.Net.FtpWebRequest
            ftp_request = System.Net.WebRequest.Create(FtpFileName)
            ftp_request.Method = Net.WebRequestMethods.Ftp.UploadFile
            ftp_request.Credentials = New System.Net.NetworkCredential(ftpUserName, ftpPassword)
            ftp_request.UsePassive = True
            ftp_request.UseBinary = True
            ftp_request.KeepAlive = False

            Dim filecontent As Byte()
            Using fs = New System.IO.FileStream(SourceFile, System.IO.FileMode.Open)
                ' CInt(fs.Length) limits the buffer to files that fit in an Integer byte count.
                filecontent = New Byte(CInt(fs.Length) - 1) {}
                fs.Read(filecontent, 0, CInt(fs.Length))
                fs.Flush()
                fs.Close()
            End Using

            ftp_request.ContentLength = filecontent.Length
            Using requestStream As System.IO.Stream = ftp_request.GetRequestStream()
                requestStream.Write(filecontent, 0, filecontent.Length)
            End Using
            Dim ftp_responce As Net.FtpWebResponse = ftp_request.GetResponse
            ftp_responce.Close()

            Return True
        Catch ex As Net.WebException
            Dim objgenfunction As New GenFunction
            objgenfunction.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Changing the radiology type empties the item list, the description fields and the
    ''' coordinates, then shows the type's default image from PRC_IMAGENAME. When the type has no
    ''' image row or name, ImgRadimage and txtFilename keep their earlier values.
    ''' </summary>
    Protected Sub Btnradtype_ServerClick(sender As Object, e As EventArgs) Handles Btnradtype.ServerClick
        Dim objGraphicalRadiologyBLL As New GraphicalRadiologyBLL
        Dim dt2 As New DataTable
        Dim objSettingsBLL As New SettingsBLL
        Dim objHospitalSettingsDto As New HospitalSettingsDto
        Dim radtype As String
        FillRepeater()
        txtRadDesc.Value = ""
        txtRadShortName.Value = ""
        radtype = hdnRadType.Value.Trim()
        txtCoords.Value = ""
        dt2 = objGraphicalRadiologyBLL.GetRadiologyType(radtype)

        If dt2.Rows.Count > 0 Then
            If Not IsDBNull(dt2.Rows(0)("PRC_IMAGENAME")) Then
                objHospitalSettingsDto = objSettingsBLL.GetHospitalSettings()
                ImgRadimage.Src = objHospitalSettingsDto.WebImagePath & "\RadiologyImg\" & dt2.Rows(0)("PRC_IMAGENAME")
                txtFilename.Value = dt2.Rows(0)("PRC_IMAGENAME")

            End If

        End If

    End Sub
End Class
