' One portfolio record of StockAnalyserDB, as UnPack fills it.
Public Structure StkDBRecordType
    Public name As String
    Public symbol As String
    Public shares As UInt32
    Public price As Single
    Public market_price As Single
    Public download As Short
End Structure
