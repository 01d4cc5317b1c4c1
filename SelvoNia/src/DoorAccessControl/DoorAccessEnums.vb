' Enumerations for door access setup. DoorControlType gives each supported system a display name
' through its Description attribute. The others pick a Salto staging table, a Paxton turnstile
' reader and a user type.
Imports System.ComponentModel

Namespace DoorAccessControl

    Public Enum DoorControlType
        <Description("Paxton Net2")> Paxton_Net2 = 0
        <Description("Salto ProAccess Space")> Salto_ProAccess_Space
        <Description("Almas Optima")> Almas_Optima
        <Description("Suprema BioStar2")> Suprema_Biostar2
    End Enum

    Public Enum SaltoStagingTableTarget
        InternalTable = 0
        ExternalTable
    End Enum

    Public Enum PaxtonTurnstileDoorReader
        Reader1 = 0
        Reader2
    End Enum

    Public Enum NorletraUserType
        ''' <summary>
        ''' Each value is the character code of its letter, so StaffMember is 83 and reads back as
        ''' S.
        ''' </summary>
        StaffMember = Asc("S")
        Visitor = Asc("V")
        PrebookVisitor = Asc("P")
    End Enum
End Namespace
