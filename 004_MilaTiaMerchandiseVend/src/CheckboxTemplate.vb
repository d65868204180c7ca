' Puts a check box that posts back into each grid row. When the row is data bound, it stores the
' row's field value as an attribute on the box and raises ItemDataBinding so the page can set the
' box's state. When the user toggles a box, the page posts back and CheckedChanged is raised with
' the new checked state and the value read back from that attribute.
Imports System
Imports System.ComponentModel
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

''' <summary>
''' Checkbox template will connect to a checkbox field in the grid and get the value 
''' </summary>
<CLSCompliant(True)> _
Public NotInheritable Class CheckboxTemplate
    Implements ITemplate

    Public Event ItemDataBinding(ByVal control As CheckBox, ByVal data As String)
    Public Event CheckedChanged(ByVal value As Boolean, ByVal data As String)

    Private m_DataFieldName As String
    ''' <summary>
    ''' True only while a row is being bound; the change handler raises nothing while it is set.
    ''' </summary>
    Private m_Binding As Boolean = False

    Public Sub New(ByVal dataFieldName As String)
        m_DataFieldName = dataFieldName
    End Sub

    Public Sub InstantiateIn(ByVal container As Control) Implements ITemplate.InstantiateIn
        Dim Checkbox As New CheckBox
        Dim placeHolder As New PlaceHolder

        Checkbox.ID = m_DataFieldName & "CheckBox"
        Checkbox.AutoPostBack = True
        Checkbox.CausesValidation = False

        placeHolder.Controls.Add(Checkbox)

        AddHandler placeHolder.DataBinding, AddressOf Me.PlaceHolder_DataBinding
        AddHandler Checkbox.CheckedChanged, AddressOf Me.CheckboxControl_CheckedChanged

        container.Controls.Add(placeHolder)

    End Sub

    Private Sub PlaceHolder_DataBinding(ByVal sender As Object, ByVal e As EventArgs)
        Try
            m_Binding = True
            Dim placeHolder As PlaceHolder = CType(sender, PlaceHolder)
            Dim row As GridViewRow = CType(placeHolder.NamingContainer, GridViewRow)
            Dim checkbox As CheckBox = CType(placeHolder.NamingContainer.FindControl(m_DataFieldName & "CheckBox"), CheckBox)
            Dim data As String = CStr(DataBinder.Eval(row.DataItem, m_DataFieldName))

            ' The attribute key is the bare field name with no suffix, and the change handler
            ' reads it under that same key.
            checkbox.Attributes.Add(m_DataFieldName, data)

            RaiseEvent ItemDataBinding(checkbox, data)
        Catch ex As Exception

        Finally
            m_Binding = False
        End Try
    End Sub

    Private Sub CheckboxControl_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        If Not m_Binding Then
            RaiseEvent CheckedChanged(sender.Checked, sender.Attributes(m_DataFieldName))
        End If
    End Sub

End Class
