' Creates one button per grid row, with text and skin taken from the constructor. When the row is
' data bound, it copies the row's value of the data field into both the button's CommandName and
' its CommandArgument. The grid's command event therefore receives the row's value in either
' property.
Imports System
Imports System.ComponentModel
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

''' <summary>
''' A ButtonTemplate instance is used by a ImageGridView control to create a button control.
''' </summary>
<CLSCompliant(True)> _
Public NotInheritable Class ButtonTemplate
    Implements ITemplate

    Private m_DataFieldName As String
    Private m_ButtonText As String
    Private m_SkinID As String

    Public Sub New(ByVal dataFieldName As String, ByVal buttonText As String, ByVal skinID As String)
        m_DataFieldName = dataFieldName
        m_ButtonText = buttonText
        m_SkinID = skinID
    End Sub

    Public Sub InstantiateIn(ByVal container As Control) Implements ITemplate.InstantiateIn

        Dim placeHolder As New PlaceHolder
        Dim button As New Button

        button.ID = m_DataFieldName & "Button"
        button.CausesValidation = False
        button.Text = m_ButtonText
        button.SkinID = m_SkinID
        placeHolder.Controls.Add(button)

        AddHandler placeHolder.DataBinding, AddressOf Me.PlaceHolder_DataBinding
        container.Controls.Add(placeHolder)

    End Sub

    Private Sub PlaceHolder_DataBinding(ByVal sender As Object, ByVal e As EventArgs)
        Try
            Dim value As String

            Dim placeHolder As PlaceHolder = CType(sender, PlaceHolder)
            ' Get the GridViewRow object that is involved in a databinding event
            Dim row As GridViewRow = CType(placeHolder.NamingContainer, GridViewRow)
            ' The naming container is the GridViewRow, so the lookup uses the same ID built in
            ' InstantiateIn and stays within this row.
            Dim button As Button = CType(placeHolder.NamingContainer.FindControl(m_DataFieldName & "Button"), Button)
            value = CType(DataBinder.Eval(row.DataItem, m_DataFieldName), String)
            button.CommandArgument = value
            ' An exception here, such as from a row without that field, is caught and ignored, and
            ' the command properties stay unset.
            button.CommandName = value
        Catch ex As Exception

        End Try
    End Sub

End Class
