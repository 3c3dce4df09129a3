' Three-state check value with ordinals Unchecked 0, Checked 1, Indeterminate 2.
Namespace param
Public Enum CheckState
    Unchecked
    Checked
    Indeterminate
End Enum
End Namespace
