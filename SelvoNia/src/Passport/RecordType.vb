Namespace Passport
    ''' <summary>
    ''' The type of data record a user is viewing or updating. E.g. parent data, or pupil data
    ''' </summary>
    Public Enum RecordType
        ''' <summary>
        ''' Zero, so an unset RecordType already reads as PupilContact.
        ''' </summary>
        PupilContact = 0
    End Enum

End Namespace
