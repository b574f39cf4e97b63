' Four members valued 0 to 3 in declaration order.
Namespace Price.Eio
Public Enum PostType
    StartPost
    NamePost
    PricePost
    EndPost
End Enum
End namespace
