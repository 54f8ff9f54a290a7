''' <summary>
''' Record-count options whose values equal their counts, except All, which is zero.
''' </summary>
Public Enum RecordCountEnum
    One = 1
    Ten = 10
    OneHundred = 100
    All = 0
End Enum
