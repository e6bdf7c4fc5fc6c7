''' <summary>
''' The invoice types whose rows T_RV_RECHNUNGSTYPEN holds under these AutoIDs.
''' </summary>
Public Enum EnumRechnungstyp
    Baurechnung = 1
    Rechnung = 2
End Enum

''' <summary>
''' How ucTreeViewBereiche shows the area tree: to manage it, to assign areas to an account, or to
''' run the report.
''' </summary>
Public Enum EnumModus
    Verwalten
    Zuweisen
    Bericht
End Enum
