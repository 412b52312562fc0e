' Defines what a food package screen exposes to its presenter: binding of data and header, focus,
' read-only mode, close preparation and change detection, plus the current Rx, selected food row,
' package size and row-change tracking.
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.Infrastructure.Interface

Public Interface IFoodPackageView
    Sub BindData()
    Sub SetFocus()
    Sub MakeReadOnly(ByVal value As Boolean)
    Sub BindParticipantHeaderData()
    Sub PrepareToClose()
    Function IsRxDatasetChanged() As Boolean

    'Public Properties from the View
    ReadOnly Property CurrentParticipantRX() As cParticipantRX
    ReadOnly Property CurrentFoodItem() As DataRowView
    Property PackageSize() As Byte

    '//====/// changes for production edits =======================================================
    Property RowCountChanged() As Boolean
    Property NewRowTracker() As Hashtable

End Interface
