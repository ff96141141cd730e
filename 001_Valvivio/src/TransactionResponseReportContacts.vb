''' <summary>
''' Captures, at construction, one person's optional field name and value for report data, along
''' with the person's ID and the instruction's site. The value comes from the person's common fields
''' first. If that value is empty, it comes from the field set of the enrollment whose Site is the
''' same object as the given site. After construction, every property is a read-only snapshot.
''' </summary>
Friend Class TransactionResponseReportContacts
    Private _personID As Guid

    Private _optionalFieldName As String
    Private _optionalFieldValue As String

    Private _instructionSite As Site

    Public ReadOnly Property PersonID() As Guid
        Get
            Return _personID
        End Get
    End Property

    Public ReadOnly Property InstructionSite() As Site
        Get
            Return _instructionSite
        End Get
    End Property

    Public ReadOnly Property OptionalFieldName() As String
        Get
            Return _optionalFieldName
        End Get
    End Property

    Public ReadOnly Property OptionalFieldValue() As String
        Get
            Return _optionalFieldValue
        End Get
    End Property


    Public Sub New(ByVal person As Person, ByVal optionalField As OptionalField, ByVal instructionSite As Site)
        _personID = person.ID
        _optionalFieldName = optionalField.Name
        _instructionSite = instructionSite

        ' Starts empty, so a missing field, a KeyNotFoundException or a site mismatch all report
        ' "".
        _optionalFieldValue = String.Empty

        If person IsNot Nothing AndAlso optionalField IsNot Nothing Then
            Try
                If person.CommonFields.GetPersonOptionalField(optionalField) IsNot Nothing Then
                    _optionalFieldValue = person.CommonFields.GetPersonOptionalField(optionalField).Value
                End If
            Catch ex As KeyNotFoundException
            End Try


            If String.IsNullOrEmpty(_optionalFieldValue) Then
                For Each psbs In person.EnrolledSites
                    Try
                        If _instructionSite IsNot Nothing AndAlso psbs.Site Is _instructionSite Then
                            If psbs.SiteFields.GetPersonOptionalField(optionalField) IsNot Nothing Then
                                _optionalFieldValue = psbs.SiteFields.GetPersonOptionalField(optionalField).Value
                                ' Leaves the constructor at the first matching enrollment, once
                                ' the value is stored.
                                Return
                            End If
                        End If
                    Catch ex As KeyNotFoundException
                    End Try
                Next
            End If
        End If

    End Sub
End Class
