' Callback that lets an ExtendedDataTable tell its owner that it changed.
Namespace helper
Public Interface IExtendedDataTableParent
    Sub onExtendedDataTableChanged(ByVal tbl As ExtendedDataTable)
End Interface
End Namespace
