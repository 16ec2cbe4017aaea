' Stand-in for the TextBoxLengthValidator control library, which no registry serves here.
Imports System.Web.UI.WebControls

Namespace txtBoxLengthValidator

    ''' <summary>Fails when the text of its control is longer than MaximumLength.</summary>
    Public Class TextBoxLengthValidator
        Inherits BaseValidator

        Public Property MaximumLength As Integer

        Protected Overrides Function EvaluateIsValid() As Boolean
            Return GetControlValidationValue(ControlToValidate).Length <= MaximumLength
        End Function
    End Class

End Namespace
