' Builds a one-row, two-cell HTML table holding Edit and Delete link buttons, wraps it in a
' placeholder and adds it to whatever container the templated control passes in. The captions are
' set once in the constructor and reused on every InstantiateIn call, so each instantiation
' creates new controls with the same text and the same IDs.
Imports System.Web.UI

<CLSCompliant(True)>   _
Public NotInheritable Class EditButtonTemplate
    Implements ITemplate
    Private m_EditButtonText As String
    Private m_DeleteButtonText As String
    Public Sub New(ByVal editButtonText As String, ByVal deleteButtonText As String)
        m_EditButtonText = editButtonText
        m_DeleteButtonText = deleteButtonText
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

        Dim EditButton As New WebControls.LinkButton
        EditButton.ID = "EditButton"
        ' Clicking Edit or Delete posts back without running the page's validators.
        EditButton.CausesValidation = False
        EditButton.CommandName = "Edit"
        EditButton.Text = m_EditButtonText
        cell1.Controls.Add(EditButton)

        ' Add cell
        cell1 = New HtmlControls.HtmlTableCell()
        Dim DeleteButton As New WebControls.LinkButton
        DeleteButton.ID = "DeleteButton"
        DeleteButton.CausesValidation = False
        DeleteButton.CommandName = "Delete"
        DeleteButton.Text = m_DeleteButtonText
        cell1.Controls.Add(DeleteButton)
        row1.Cells.Add(cell1)

        ' Add all the controls to ItemTemplate
        PlaceHolder.Controls.Add(table1)
        container.Controls.Add(PlaceHolder)

    End Sub
End Class
