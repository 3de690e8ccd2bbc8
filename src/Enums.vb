''' <summary>ixuser.Status: the SQL of the grids reads active users as status 10.</summary>
Public Enum UserStates
    Aktiv = 10
    Inaktiv = 20
End Enum

''' <summary>ixuser.LizenzType, stored as the member's name; Leer stores NULL.</summary>
Public Enum Lizenzen
    Leer = 0
    Lesen = 1
    Schreiben = 2
End Enum

''' <summary>Intervals of the password expiry date that the user grid's menu sets.</summary>
Public Enum PasswortAblaufIntervalle
    Täglich = 1
    jede_Woche = 2
    jeden_Monat = 3
    kein_Ablauf = 4
End Enum

''' <summary>ISH_DOX.GROUPS.GROUPTYPE; 1 and 2 are the combined and HID groups of the combo column.</summary>
Public Enum enGroupTypes
    Allgemein = 0
End Enum

''' <summary>What a wizard page returns to its caller.</summary>
Public Enum WizardResult
    Finished
    Canceled
End Enum

''' <summary>T_FM_History_Bereich.ChangeTracking_Type: 1 a normal trigger, 2 a deferred one.</summary>
Public Enum ChangeTrackingType
    Keine = 0
    Normal = 1
    Verzoegert = 2
End Enum

''' <summary>The standard groups of the rights history, listed in this order.</summary>
Public Enum StandardHistoryGroups
    _Alle = 0
    Auftrag = 1
    Belegungsplanung = 2
    Brandschutz = 3
    Schlüssel = 4
    Rechte = 5
End Enum

''' <summary>What a database object is: a table, a view, or missing.</summary>
Public Enum TableView
    None = 0
    Table = 1
    View = 2
End Enum

''' <summary>ATV_Bereich_Assign.TypeName: the kinds of assignment an area holds.</summary>
Public Enum ATVBereichAssignedTyp
    Bereich
    Column
    Kategorie
    Status
    SubAuftragEdit
    FillDefaultValues
    CreateATV
End Enum
