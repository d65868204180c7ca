' Puts a hyperlink in each grid row, shown as the given image when an image URL is set and
' otherwise as the given text. On data binding, the link's target becomes the base URL joined to
' the row's value of the data field.
Imports System
Imports System.ComponentModel
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

''' <summary>
''' A HyperlinkTemplate instance is used by a ImageGridView control to create a hyperlink control.
''' </summary>
<CLSCompliant(True)> _
Public NotInheritable Class HyperlinkTemplate
    Implements ITemplate

    Private m_ButtonImageUrl As String
    Private m_DataFieldName As String
    Private m_BaseUrl As String
    Private m_LinkText As String

    Public Sub New(ByVal dataFieldName As String, _
                ByVal buttonImageUrl As String, _
                ByVal baseUrl As String, _
                ByVal linkText As String)
        m_DataFieldName = dataFieldName
        m_ButtonImageUrl = buttonImageUrl
        m_BaseUrl = baseUrl
        m_LinkText = linkText
    End Sub

    Public Sub InstantiateIn(ByVal container As Control) Implements ITemplate.InstantiateIn

        Dim placeHolder As New PlaceHolder
        Dim link As New HyperLink

        link.ID = m_DataFieldName & "Hyperlink"
        link.Text = m_LinkText
        ' When ImageUrl is set, HyperLink renders the image and uses Text as its alternate text.
        link.ImageUrl = m_ButtonImageUrl

        placeHolder.Controls.Add(link)

        AddHandler placeHolder.DataBinding, AddressOf Me.PlaceHolder_DataBinding
        container.Controls.Add(placeHolder)

    End Sub

    Private Sub PlaceHolder_DataBinding(ByVal sender As Object, ByVal e As EventArgs)
        Try

            Dim placeHolder As PlaceHolder = CType(sender, PlaceHolder)
            ' Get the GridViewRow object that is involved in a databinding event
            Dim row As GridViewRow = CType(placeHolder.NamingContainer, GridViewRow)
            Dim link As HyperLink = CType(placeHolder.NamingContainer.FindControl(m_DataFieldName & "Hyperlink"), HyperLink)
            ' TrimEnd drops every trailing slash before one is added back, so a base of
            ' "Products/" or "Products//" with a value of 42 gives "Products/42" either way.
            link.NavigateUrl = m_BaseUrl.TrimEnd("/"c) & "/" & DataBinder.Eval(row.DataItem, m_DataFieldName)

        Catch ex As Exception

        End Try
    End Sub

End Class
