''' <summary>
''' Daily report groupings, by mstBrand.refGroupingDailyID.
''' </summary>
Public Enum DailyReportGroupingEnum
    Principal = 1
End Enum
