' Puts an image button in each grid row. When the row is data bound, the button gets the fixed
' command name from the constructor and the row's value of the data field as its command argument.
' A handler for the grid's command event can then tell the action from the name and the row from
' the argument.
Imports System
Imports System.ComponentModel
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

''' <summary>
''' ImageButtonTemplate instances are used by a ImageGridView control to return image button data.
''' </summary>
<CLSCompliant(True)> _
Public NotInheritable Class ImageButtonTemplate
    Implements ITemplate

    Private m_ButtonImageUrl As String
    Private m_DataFieldName As String
    Private m_CommandName As String

    Public Sub New(ByVal dataFieldName As String, _
                   ByVal buttonImageUrl As String, _
                   ByVal commandName As String)
        m_DataFieldName = dataFieldName
        m_ButtonImageUrl = buttonImageUrl
        m_CommandName = commandName
    End Sub

    Public Sub InstantiateIn(ByVal container As Control) Implements ITemplate.InstantiateIn

        Dim placeHolder As New PlaceHolder
        Dim cmd As New ImageButton

        cmd.ID = m_DataFieldName & "ImageButton"
        cmd.ImageUrl = m_ButtonImageUrl
        ' Validation is skipped so the command goes through even when other fields on the page are
        ' invalid.
        cmd.CausesValidation = False

        placeHolder.Controls.Add(cmd)

        AddHandler placeHolder.DataBinding, AddressOf Me.PlaceHolder_DataBinding
        container.Controls.Add(placeHolder)

    End Sub

    Private Sub PlaceHolder_DataBinding(ByVal sender As Object, ByVal e As EventArgs)
        Try
            Dim placeHolder As PlaceHolder = CType(sender, PlaceHolder)
            ' Get the GridViewRow object that is involved in a databinding event
            Dim row As GridViewRow = CType(placeHolder.NamingContainer, GridViewRow)
            Dim imageButton As ImageButton = CType(placeHolder.NamingContainer.FindControl(m_DataFieldName & "ImageButton"), ImageButton)
            ' A DBNull value or a missing field throws here, and the catch leaves the command
            ' properties unset.
            Dim value As String = CType(DataBinder.Eval(row.DataItem, m_DataFieldName), String)

            imageButton.CommandArgument = value
            imageButton.CommandName = m_CommandName
        Catch ex As Exception

        End Try

    End Sub

End Class
