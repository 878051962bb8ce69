' Sample enumeration; only the first three values carry Description attributes.
Namespace ViewModel
Public Enum TestEnums
    <System.ComponentModel.Description("Eins")>
    ValueOne
    <System.ComponentModel.Description("Zwei")>
    ValueTwo
    <System.ComponentModel.Description("tré")>
    ValueThree
    ValueFour


End Enum

End Namespace
