' Creates for each grid row a text box, sized and length-limited from the constructor, paired with
' a required-field validator that shows "*" beside the box and the given message in any summary. A
' protected hook lets a derived class add more validators to the same placeholder. On data binding
' the box is filled from the row's field value, and as a bindable template it returns the box's
' text under the field name for updates.
Imports System
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

''' <summary>
''' A required field template instance is used by a ImageGridView control to create a textbox control with a required field validation attached.
''' </summary>
<CLSCompliant(True)> _
Public Class RequiredFieldTemplate
    Implements IBindableTemplate

    Private ValidateField As RequiredFieldValidator
    Private m_DataFieldName As String
    Private m_NoValueErrorMessage As String
    Private m_FieldWidth As Integer
    Private m_MaxLength As Integer
    Private m_SkinID As String

    Public Sub New(ByVal dataFieldName As String, _
                   ByVal noValueErrorMessage As String, _
                   ByVal fieldWidth As Integer, _
                   ByVal maxLength As Integer, _
                   ByVal skinID As String)
        m_DataFieldName = dataFieldName
        m_NoValueErrorMessage = noValueErrorMessage
        m_FieldWidth = fieldWidth
        m_MaxLength = maxLength
        m_SkinID = skinID
    End Sub

    Public Sub InstantiateIn(ByVal container As Control) Implements ITemplate.InstantiateIn
        Dim placeHolder As New PlaceHolder
        Dim txt As New TextBox

        txt.ID = m_DataFieldName & "TextBox"
        txt.Width = m_FieldWidth
        ' A MaxLength of zero places no limit on input.
        txt.MaxLength = m_MaxLength

        ' A validator of its own for each row: one control can have only one parent.
        ValidateField = New RequiredFieldValidator
        With ValidateField
            .ID = txt.ID & "RequiredFieldValidator"
            ' ControlToValidate is resolved in the validator's naming container, the grid row, so
            ' each row's validator checks only its own text box.
            .ControlToValidate = txt.ID
            .ErrorMessage = m_NoValueErrorMessage
            .Text = "*"
            .SetFocusOnError = True
            .SkinID = m_SkinID
        End With
        placeHolder.Controls.Add(txt)
        placeHolder.Controls.Add(ValidateField)
        ' The hook is called after both controls are in the placeholder, so derived validators
        ' come after the required one and can refer to the text box by the ID passed in.
        Me.OnAddValidators(placeHolder, txt.ID)

        AddHandler placeHolder.DataBinding, AddressOf Me.PlaceHolder_DataBinding

        container.Controls.Add(placeHolder)
    End Sub

    Private Sub PlaceHolder_DataBinding(ByVal sender As Object, ByVal e As EventArgs)
        Try
            Dim placeHolder As PlaceHolder = CType(sender, PlaceHolder)
            Dim row As GridViewRow = CType(placeHolder.NamingContainer, GridViewRow)
            Dim txt As TextBox = CType(placeHolder.NamingContainer.FindControl(m_DataFieldName & "TextBox"), TextBox)

            ' CStr throws on a DBNull value, and the catch then leaves the box's text as it was.
            txt.Text = CStr(DataBinder.Eval(row.DataItem, m_DataFieldName))
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Does nothing here; a derived class overrides it to add its own validators.
    ''' </summary>
    Protected Overridable Sub OnAddValidators(ByVal placeHolder As PlaceHolder, ByVal controlToValidate As String)
    End Sub

    Public Function ExtractValues(ByVal container As System.Web.UI.Control) As System.Collections.Specialized.IOrderedDictionary Implements System.Web.UI.IBindableTemplate.ExtractValues
        Dim values As New OrderedDictionary
        Dim txt As TextBox = CType(container.FindControl(m_DataFieldName & "TextBox"), TextBox)
        values.Add(m_DataFieldName, txt.Text)
        Return values
    End Function
End Class
