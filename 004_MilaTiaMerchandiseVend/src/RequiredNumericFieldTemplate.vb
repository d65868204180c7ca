Imports System
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

''' <summary>
''' A required field template instance is used by a ImageGridView control to create a textbox control with a range validation attached.
''' </summary>
<CLSCompliant(True)> _
Public NotInheritable Class RequiredNumericFieldTemplate
    Inherits RequiredFieldTemplate

    Private ValidateRange As RangeValidator
    Private m_InvalidValueErrorMessage As String
    Private m_MinValue As Single
    Private m_MaxValue As Single
    Private m_NumberType As ValidationDataType

    Public Sub New(ByVal dataFieldName As String, _
                   ByVal noValueErrorMessage As String, _
                   ByVal fieldWidth As Integer, _
                   ByVal invalidValueErrorMessage As String, _
                   ByVal minValue As Single, _
                   ByVal maxValue As Single, _
                   ByVal numberType As ValidationDataType, _
                   ByVal skinID As String)

        ' MaxLength is the length of the longer bound as text with group separators and two
        ' decimals, so every value in range fits. For example, 999999 gives 10 ("999,999.00").
        MyBase.New(dataFieldName, noValueErrorMessage, fieldWidth, Math.Max(minValue.ToString("N").Length, maxValue.ToString("N").Length), skinID)
        m_InvalidValueErrorMessage = invalidValueErrorMessage
        m_MinValue = minValue
        m_MaxValue = maxValue
        m_NumberType = numberType
    End Sub

    ''' <summary>
    ''' An empty box passes a RangeValidator, so blanks are caught only by the base class's required
    ''' validator.
    ''' </summary>
    Protected Overrides Sub OnAddValidators(ByVal placeHolder As PlaceHolder, ByVal controlToValidate As String)
        ' A validator of its own for each row: one control can have only one parent.
        ValidateRange = New RangeValidator
        With ValidateRange
            .ID = controlToValidate & "RangeValidator"
            .ControlToValidate = controlToValidate
            .ErrorMessage = m_InvalidValueErrorMessage
            .Text = "*"
            .Type = m_NumberType
            ' The bounds become text in the current culture. Type decides how they and the input
            ' are compared.
            .MinimumValue = CStr(m_MinValue)
            .MaximumValue = CStr(m_MaxValue)
            .SetFocusOnError = True
        End With
        placeHolder.Controls.Add(ValidateRange)
    End Sub

End Class
