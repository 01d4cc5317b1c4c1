Imports SelvoNia.Structures

''' <summary>
''' Decides whether a stored document must be rewritten. Times stamped afresh on every pass
''' (updated, created and mark times) are left out, or every document would be rewritten each pass.
''' Strings are compared with VB's "=", so Nothing and "" count as equal.
''' </summary>
Public Module CloudantComparisonHelper

    ''' <summary>
    ''' When the attendance register could not be read, the marks were not worked out this pass and
    ''' are left out too.
    ''' </summary>
    Public Function HasPupilChanged(newPupil As Pupil, cachedPupil As Pupil, attendanceRegisterFailed As Boolean) As Boolean
        If newPupil.FirstName <> cachedPupil.FirstName OrElse
            newPupil.LastName <> cachedPupil.LastName OrElse
            newPupil.Type <> cachedPupil.Type OrElse
            newPupil.Form <> cachedPupil.Form OrElse
            newPupil.Year <> cachedPupil.Year OrElse
            newPupil.IsEarlyLeaver <> cachedPupil.IsEarlyLeaver OrElse
            newPupil.IsLateArrival <> cachedPupil.IsLateArrival OrElse
            newPupil.IsSixthForm <> cachedPupil.IsSixthForm OrElse
            newPupil.Counted <> cachedPupil.Counted OrElse
            newPupil.Action <> cachedPupil.Action OrElse
            newPupil.ActionTime <> cachedPupil.ActionTime OrElse
            newPupil.Location <> cachedPupil.Location OrElse
            newPupil.AppType <> cachedPupil.AppType OrElse
            newPupil.DbName <> cachedPupil.DbName OrElse
            newPupil.TripName <> cachedPupil.TripName OrElse
            newPupil.AutoAccount <> cachedPupil.AutoAccount OrElse
            Not SameScanCodes(newPupil.Scancodes, cachedPupil.Scancodes) Then
            Return True
        End If
        If attendanceRegisterFailed Then Return False
        Return newPupil.MisAmMark <> cachedPupil.MisAmMark OrElse newPupil.MisPmMark <> cachedPupil.MisPmMark
    End Function

    ''' <summary>
    ''' Compares the fields PushDBSRecords copies to the signed-in document. False when there is no
    ''' such document.
    ''' </summary>
    Public Function HasSignedInStaffChanged(dbsRecord As DBSRecord, cloudantSignedInStaff As CloudantSignedInStaff) As Boolean
        If cloudantSignedInStaff Is Nothing Then Return False
        Return cloudantSignedInStaff.FirstName <> dbsRecord.FirstName OrElse
            cloudantSignedInStaff.LastName <> dbsRecord.Surname OrElse
            cloudantSignedInStaff.Email <> dbsRecord.EmailAddress OrElse
            cloudantSignedInStaff.Position <> dbsRecord.StaffPosition OrElse
            cloudantSignedInStaff.IsStaff <> dbsRecord.MemberOfStaff OrElse
            Not Nullable.Equals(cloudantSignedInStaff.evacassistance, CType(dbsRecord.EvacAssistance, Boolean?))
    End Function

    ''' <summary>
    ''' Compares the fields PushDBSRecords copies to the personnel document.
    ''' </summary>
    Public Function HasStaffChanged(cloudantStaff As CloudantStaff, dbsRecord As DBSRecord, scanCodes As List(Of String)) As Boolean
        Return cloudantStaff.FirstName <> dbsRecord.FirstName OrElse
            cloudantStaff.LastName <> dbsRecord.Surname OrElse
            cloudantStaff.Email <> dbsRecord.EmailAddress OrElse
            cloudantStaff.IsStaff <> dbsRecord.MemberOfStaff OrElse
            cloudantStaff.EvacGroup <> dbsRecord.EvacuationGroup OrElse
            cloudantStaff.Action <> dbsRecord.LastActivity OrElse
            cloudantStaff.ActionTime <> CloudantHelper.ConvertDateTimeToString(dbsRecord.LastActivityDate, False) OrElse
            cloudantStaff.Location <> dbsRecord.LastEventLocation OrElse
            cloudantStaff.Position <> dbsRecord.StaffPosition OrElse
            cloudantStaff.RemoteWorking <> (dbsRecord.LastEventLocation = "Remote Working") OrElse
            Not Nullable.Equals(cloudantStaff.evacassistance, CType(dbsRecord.EvacAssistance, Boolean?)) OrElse
            Not SameScanCodes(cloudantStaff.Scancodes, scanCodes)
    End Function

    Private Function SameScanCodes(codes As List(Of String), otherCodes As List(Of String)) As Boolean
        Return If(codes, New List(Of String)).SequenceEqual(If(otherCodes, New List(Of String)))
    End Function

End Module
