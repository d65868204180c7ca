' Builds, for each grid row, a one-row table holding a "+" button, a "-" button and a read-only
' quantity text box, all with IDs made from the data field name. When the row is data bound, the
' placeholder's handler finds those controls again through the row, stores the row's field value
' as an attribute on both buttons and raises ItemDataBinding so the page can fill in the quantity.
' A later click reads the value back from the clicked button's attribute and raises
' PlusButtonClicked or MinusButtonClicked with it.
Imports System
Imports System.ComponentModel
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls

''' <summary>
''' A basket template instance is used by a ImageGridView control to create a row containing an add button, a remove button and a textbox.
''' </summary>
<CLSCompliant(True)> _
Public NotInheritable Class BasketTemplate
    Implements ITemplate

    Public Event ItemDataBinding(ByVal control As TextBox, ByVal data As String)
    Public Event PlusButtonClicked(ByVal data As String)
    Public Event MinusButtonClicked(ByVal data As String)

    Private m_DataFieldName As String
    ''' <summary>
    ''' Set only while PlaceHolder_DataBinding runs. One template instance serves every row, so all
    ''' rows share this flag, and the click handlers raise nothing while it is set.
    ''' </summary>
    Private m_Binding As Boolean = False

    Public Sub New(ByVal dataFieldName As String)
        m_DataFieldName = dataFieldName
    End Sub

    Public Sub InstantiateIn(ByVal container As Control) Implements ITemplate.InstantiateIn

        Dim placeHolder As New PlaceHolder
        Dim outerTable As New HtmlTable
        Dim row As New HtmlTableRow
        outerTable.Rows.Add(row)

        Dim plusCell As New HtmlTableCell()
        row.Cells.Add(plusCell)

        Dim plusButton As New Button
        With plusButton
            ' These suffixes must match the ones PlaceHolder_DataBinding looks up. With a field
            ' named StockID, the IDs become StockIDPlusButton, StockIDMinusButton and
            ' StockIDTextBox.
            .ID = m_DataFieldName & "PlusButton"
            .CausesValidation = False
            .Text = "+"
        End With
        plusCell.Controls.Add(plusButton)

        Dim minusButton As New Button
        With minusButton
            .ID = m_DataFieldName & "MinusButton"
            .CausesValidation = False
            .Text = "-"
        End With
        Dim minusCell As New HtmlTableCell()
        minusCell.Controls.Add(minusButton)
        row.Cells.Add(minusCell)

        Dim quantityText As New TextBox
        With quantityText
            .ID = m_DataFieldName & "TextBox"
            .AutoPostBack = False
            .CausesValidation = False
            ' The box only shows a quantity: it is read-only and does not post back, so the
            ' quantity changes only through the buttons and whatever handles their events.
            .ReadOnly = True
            .Width = 25
        End With
        Dim quantityCell As New HtmlTableCell()
        quantityCell.Controls.Add(quantityText)
        row.Cells.Add(quantityCell)

        placeHolder.Controls.Add(outerTable)

        AddHandler placeHolder.DataBinding, AddressOf Me.PlaceHolder_DataBinding
        AddHandler plusButton.Click, AddressOf Me.PlusButton_Clicked
        AddHandler minusButton.Click, AddressOf Me.MinusButton_Clicked

        container.Controls.Add(placeHolder)

    End Sub

    Private Sub PlaceHolder_DataBinding(ByVal sender As Object, ByVal e As EventArgs)
        Try
            m_Binding = True
            Dim value As String
            Dim placeHolder As PlaceHolder = CType(sender, PlaceHolder)
            ' Get the GridViewRow object that is involved in a databinding event
            Dim row As GridViewRow = CType(placeHolder.NamingContainer, GridViewRow)
            ' The placeholder's naming container is the GridViewRow, so FindControl resolves the
            ' IDs given in InstantiateIn within this row only.
            Dim quantity As TextBox = CType(placeHolder.NamingContainer.FindControl(m_DataFieldName & "TextBox"), TextBox)
            Dim plusButton As Button = CType(placeHolder.NamingContainer.FindControl(m_DataFieldName & "PlusButton"), Button)
            Dim minusButton As Button = CType(placeHolder.NamingContainer.FindControl(m_DataFieldName & "MinusButton"), Button)

            value = CType(DataBinder.Eval(row.DataItem, m_DataFieldName), String)

            ' The attribute name repeats the button ID, and the click handler reads the same name
            ' from the sender to recover this row's value.
            plusButton.Attributes.Add(m_DataFieldName & "PlusButton", value)
            minusButton.Attributes.Add(m_DataFieldName & "MinusButton", value)

            RaiseEvent ItemDataBinding(quantity, value)
        Catch ex As Exception

        Finally
            m_Binding = False
        End Try
    End Sub

    Private Sub PlusButton_Clicked(ByVal sender As Object, ByVal e As EventArgs)
        If Not m_Binding Then
            RaiseEvent PlusButtonClicked(sender.Attributes(m_DataFieldName & "PlusButton"))
        End If
    End Sub

    Private Sub MinusButton_Clicked(ByVal sender As Object, ByVal e As EventArgs)
        If Not m_Binding Then
            RaiseEvent MinusButtonClicked(sender.Attributes(m_DataFieldName & "MinusButton"))
        End If
    End Sub

End Class
