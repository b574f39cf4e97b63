' Explicit numbers with gaps; Enum.IsDefined tells whether a number is listed.
Namespace Price.Eio
Public Enum VendorCode
    EScandia = 1
    Selga = 3
    Moel = 6
    Solar = 7
    Elkedjan = 10
    Storel = 11
    EelTeknik = 13
End Enum
End namespace
