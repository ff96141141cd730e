' Edits the value of one optional field for a bulk update and validates each assignment before
' storing it. The constructor builds the validation context that the Value setter relies on and
' loads the existing values for the field, limited to a site when one is given. A successful
' assignment stores the text and turns Selected on or off depending on whether it is empty. Any
' validation failure surfaces as a ValidationException from the setter, and the old value is kept.
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations

Public Class BulkUpdateOptionalFieldViewModel
    Implements INotifyPropertyChanged

    Private _optionalField As OptionalField
    Friend ReadOnly Property OptionalField As OptionalField
        Get
            Return _optionalField
        End Get
    End Property

    Public ReadOnly Property Name As String
        Get
            Return _optionalField.Name
        End Get
    End Property

    Private _fieldValue As String
    ''' <summary>
    ''' Built once in the constructor with MemberName "Value", so ValidateProperty checks the
    ''' attributes declared on Value, such as the length limit.
    ''' </summary>
    Private ValueValidationContext As Object
    <StringLength(50, ErrorMessageResourceName:="LengthValue", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property Value As String
        Get
            Return _fieldValue
        End Get
        Set(value As String)
            ' Runs the StringLength rule first, so a value longer than 50 characters throws before
            ' the type check is reached.
            Validator.ValidateProperty(value, ValueValidationContext)

            ' Check that the optional field's type is being respected
            If value <> String.Empty Then
                Dim validateAgainstType As Type = _optionalField.ValueType
                ' value is always a String here, so this branch runs for any field whose ValueType
                ' is not String.
                If validateAgainstType <> value.GetType() Then
                    Dim newValue As Object = Nothing
                    ' Only Double and DateTime are checked; text for a field of any other type is
                    ' accepted unchanged. The parsed result is discarded, and the raw string is
                    ' what gets stored.
                    Select Case validateAgainstType
                        Case GetType(Double)
                            ' For example, "12.5" passes for a Double field, while "abc" throws a
                            ' message made of the field name and the "ProvideNumberValue"
                            ' resource.
                            If Not Double.TryParse(value, newValue) Then
                                Dim message As String = String.Format("{0}: {1}", Me.OptionalField.Name, Utils.GetResource("ProvideNumberValue"))
                                Throw New ValidationException(message)
                            End If
                            Exit Select

                        Case GetType(DateTime)
                            If Not Date.TryParse(value, newValue) Then
                                Dim message As String = String.Format("{0}: {1}", Me.OptionalField.Name, Utils.GetResource("ProvideDateValue"))
                                Throw New ValidationException(message)
                            End If
                            Exit Select


                    End Select
                End If
            End If

            _fieldValue = value
            ' Entering any non-empty text marks the field for inclusion, and clearing it deselects
            ' the field.
            Me.Selected = (value <> String.Empty)

            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Value"))
        End Set
    End Property

    Public ReadOnly Property ValueType As Type
        Get
            Return _optionalField.ValueType
        End Get
    End Property

    Private _selected As Boolean = False
    Public Property Selected As Boolean
        Get
            Return _selected
        End Get
        Set(value As Boolean)
            _selected = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Selected"))
        End Set
    End Property

    Private _existingValues As List(Of Object)
    Public ReadOnly Property ExistingValues As List(Of Object)
        Get
            Return _existingValues
        End Get
    End Property

    ''' <summary>
    ''' Existing values are fetched once here and are not refreshed when Value changes.
    ''' </summary>
    Friend Sub New(optionalField As OptionalField, Optional selectedSite As Site = Nothing)
        Me.ValueValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Value"}
        _optionalField = optionalField

        If selectedSite IsNot Nothing Then
            _existingValues = PersonOptionalField.GetExistingValues(_optionalField, selectedSite)
        Else
            _existingValues = PersonOptionalField.GetExistingValues(_optionalField)
        End If
    End Sub

    Public Event PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
End Class
