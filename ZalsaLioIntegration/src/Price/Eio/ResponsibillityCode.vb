' Explicit, non-consecutive values; casting an unlisted integer gives an unnamed value.
Namespace Price.Eio
Public Enum ResponsibillityCode
    IncreacedResponcibillityApplyes = 74
    IncreacedResponcibillityNotApplyes = 78
    OtherDeal = 65
End Enum
End namespace
