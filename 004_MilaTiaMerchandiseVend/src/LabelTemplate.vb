' Shows the row's value of a data field in a label, formatted with an optional format string. As a
' bindable template, it hands the label's text back under the field name when the grid extracts
' values. Both directions find the label by an ID made from the field name.
Imports System
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

''' <summary>
''' A label template instance is used by an ImageGridView control to add a label control.
''' </summary>
<CLSCompliant(True)> _
Public NotInheritable Class LabelTemplate
    Implements IBindableTemplate

    Private m_DataFieldName As String
    ''' <summary>
    ''' Left as Nothing by the one-argument constructor, in which case the value is shown in its
    ''' plain string form.
    ''' </summary>
    Private m_DataFormatString As String

    Public Sub New(ByVal dataFieldName As String)
        m_DataFieldName = dataFieldName
    End Sub

    Public Sub New(ByVal dataFieldName As String, ByVal dataFormatString As String)
        m_DataFieldName = dataFieldName
        m_DataFormatString = dataFormatString
    End Sub

    Public Sub InstantiateIn(ByVal container As Control) Implements ITemplate.InstantiateIn

        Dim placeHolder As New PlaceHolder
        Dim label As New Label

        label.ID = m_DataFieldName & "Label"

        placeHolder.Controls.Add(label)

        AddHandler placeHolder.DataBinding, AddressOf Me.PlaceHolder_DataBinding
        container.Controls.Add(placeHolder)

    End Sub

    Private Sub PlaceHolder_DataBinding(ByVal sender As Object, ByVal e As EventArgs)
        Try
            ' Get the Label to bind to and its containing PlaceHolder
            Dim placeHolder As PlaceHolder = CType(sender, PlaceHolder)
            ' Get the GridViewRow object that is involved in a databinding event
            Dim row As GridViewRow = CType(placeHolder.NamingContainer, GridViewRow)
            Dim label As Label = CType(placeHolder.NamingContainer.FindControl(m_DataFieldName & "Label"), Label)
            ' With a format such as "{0:N2}", a value of 1234.5 shows as "1,234.50" under a
            ' culture that uses those separators.
            label.Text = DataBinder.Eval(row.DataItem, m_DataFieldName, m_DataFormatString)
        Catch ex As Exception

        End Try
    End Sub

    Public Function ExtractValues(ByVal container As System.Web.UI.Control) As System.Collections.Specialized.IOrderedDictionary Implements System.Web.UI.IBindableTemplate.ExtractValues
        Dim values As New OrderedDictionary
        Dim label As Label = CType(container.FindControl(m_DataFieldName & "Label"), Label)
        ' The value returned is the label's displayed text, so a formatted value comes back
        ' formatted rather than as the original field value.
        values.Add(m_DataFieldName, label.Text)
        Return values
    End Function


End Class
