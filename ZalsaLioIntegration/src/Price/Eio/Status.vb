' Each member has a fixed value; other integers cast to Status stay unnamed.
Namespace Price.Eio
Public Enum Status
    NewProduct = 43
    PriceNotUpdated = 45
    PriceUpdated = 32
    PriceOnRequest = 63
End Enum
End namespace
