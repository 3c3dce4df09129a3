' Enumerates phase kinds; Unknown comes first, so it equals zero and is the default value.
Namespace eos
Public Enum PhaseTypes
    Unknown
    Liquid
    Vapor
    Solid
End Enum
End Namespace
