' Builds the editing-mode counterpart of the Edit/Delete template: a one-row table with Update and
' Cancel link buttons, inside a placeholder that is added to the container. When clicked, the
' buttons bubble up the CommandName values Update and Cancel, and their captions come from the
' constructor.
Imports System.Web.UI

<CLSCompliant(True)>   _
Public NotInheritable Class UpdateButtonTemplate
    Implements ITemplate
    Private m_UpdateButtonText As String
    Private m_CancelButtonText As String
    Public Sub New(ByVal updateButtonText As String, ByVal cancelButtonText As String)
        m_UpdateButtonText = updateButtonText
        m_CancelButtonText = cancelButtonText
    End Sub
    Public Sub InstantiateIn(ByVal container As Control) Implements ITemplate.InstantiateIn
        ' Create the ASP.NET server control tree that makes up the template.
        Dim PlaceHolder As New WebControls.PlaceHolder()
        Dim table1 As New HtmlControls.HtmlTable
        Dim row1 As HtmlControls.HtmlTableRow
        row1 = New HtmlControls.HtmlTableRow()
        table1.Rows.Add(row1)

        ' Add cell
        Dim cell1 As HtmlControls.HtmlTableCell
        cell1 = New HtmlControls.HtmlTableCell()
        row1.Cells.Add(cell1)

        Dim UpdateButton As New WebControls.LinkButton
        UpdateButton.ID = "UpdateButton"
        ' Unlike the other buttons here, Update keeps the LinkButton default of CausesValidation =
        ' True, so page validators run when it is clicked.
        UpdateButton.CommandName = "Update"
        UpdateButton.Text = m_UpdateButtonText
        cell1.Controls.Add(UpdateButton)

        ' Add cell
        cell1 = New HtmlControls.HtmlTableCell()
        Dim CancelButton As New WebControls.LinkButton
        CancelButton.ID = "CancelButton"
        CancelButton.CommandName = "Cancel"
        ' Cancel skips validation, so an edit can be abandoned even when the entered values are
        ' invalid.
        CancelButton.CausesValidation = False
        CancelButton.Text = m_CancelButtonText
        cell1.Controls.Add(CancelButton)
        row1.Cells.Add(cell1)

        ' Add all the controls to ItemTemplate
        PlaceHolder.Controls.Add(table1)
        container.Controls.Add(PlaceHolder)

    End Sub
End Class
