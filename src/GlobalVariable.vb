''' <summary>
''' Project-wide integer constants, one per stock document type, usable without module
''' qualification.
''' </summary>
Module GlobalVariable

    Public Const DOCUMENTTYPE_MONTHLYSTOCK As Integer = 7
    Public Const DOCUMENTTYPE_DAILYSTOCK As Integer = 24
    Public Const DOCUMENTTYPE_WEEKLYSTOCK As Integer = 30

End Module
