' Adds a file upload control to each grid row. When the row is data bound, it writes the row's
' value of the data field onto that control as an attribute named after the field plus
' "FileUpload", so the rendered input carries the row's value.
Imports System
Imports System.ComponentModel
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

''' <summary>
''' A FileUploadTemplate instance is used by a ImageGridView control to create a FileUpload control.
''' </summary>
<CLSCompliant(True)> _
Public NotInheritable Class FileUploadTemplate
    Implements ITemplate

    Private m_DataFieldName As String
    Private m_CommandName As String

    Public Sub New(ByVal dataFieldName As String, ByVal commandName As String)
        m_DataFieldName = dataFieldName
        m_CommandName = commandName
    End Sub

    Public Sub InstantiateIn(ByVal container As Control) Implements ITemplate.InstantiateIn

        Dim placeHolder As New PlaceHolder
        Dim fileUpload As New FileUpload

        ' PlaceHolder_DataBinding finds the control again by this same ID within the row's naming
        ' container.
        fileUpload.ID = m_DataFieldName & "FileUpload"

        placeHolder.Controls.Add(fileUpload)

        AddHandler placeHolder.DataBinding, AddressOf Me.PlaceHolder_DataBinding
        container.Controls.Add(placeHolder)

    End Sub

    Private Sub PlaceHolder_DataBinding(ByVal sender As Object, ByVal e As EventArgs)
        Try
            Dim value As String

            Dim placeHolder As PlaceHolder = CType(sender, PlaceHolder)
            ' Get the GridViewRow object that is involved in a databinding event
            Dim row As GridViewRow = CType(placeHolder.NamingContainer, GridViewRow)
            Dim fileUpload As FileUpload = CType(placeHolder.NamingContainer.FindControl(m_DataFieldName & "FileUpload"), FileUpload)
            ' A DBNull value or a missing field throws here, and the catch leaves the attribute
            ' unset.
            value = CType(DataBinder.Eval(row.DataItem, m_DataFieldName), String)

            fileUpload.Attributes.Add(m_DataFieldName & "FileUpload", value)

        Catch ex As Exception

        End Try
    End Sub

End Class
