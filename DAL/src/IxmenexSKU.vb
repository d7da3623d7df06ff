''' <summary>
''' The licensed editions of a practice database, which Security.GetSKU reads from
''' SystemSettings.SLModule.
''' </summary>
Public Enum IxmenexSKU As Int32
    Express = 180
    Drawing = 184
    Clinical = 188
    Full = 176
    Unlimited = 192
End Enum
