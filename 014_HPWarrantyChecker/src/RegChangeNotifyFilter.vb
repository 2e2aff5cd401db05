''' <summary>
''' Bit flags combined with Or, for example Key Or Value = 5.
''' </summary>
<Flags()>
Public Enum RegChangeNotifyFilter
    Key = 1
    Attribute = 2
    Value = 4
    Security = 8
End Enum
