' Lists kinds of external job; UpdateMis is the only value.
Namespace External
    Public Enum ExternalJobType
        UpdateMis
    End Enum
End Namespace
