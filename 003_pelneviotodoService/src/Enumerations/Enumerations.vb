' Plain and flag enumerations that describe fields, editors, viewers, choices, deployment and
' interaction settings for the rest of the library. Enums without explicit values count up from
' zero in declaration order. The <Flags> enums give each member its own bit, so members combine
' with Or and are tested with And or HasFlag.
Imports System.ComponentModel
Imports pelnevio.todoService.FieldDefinitions
Namespace Enumerations

Public Enum ValueTypes
    SingleValue = 0
    MultiValue = 1
End Enum

Public Enum Languages
    Flee = 0
    Scriban = 1
    Javascript = 2
    SQL = 3
End Enum

Public Enum NoValueBehaviors
    NoWarning = 0
    Highlighted = 1
    WarnOnce = 2
    WarnSelective = 3
    WarnAlways = 4
    CannotSave = 5
End Enum

''' <summary>
''' Only NotSpecified has an explicit value and the rest follow in order (SingleLineText = 1,
''' DateAndTimePicker = 2, AutoCompleteText = 24), so inserting or reordering members renumbers
''' every member after that point.
''' </summary>
Public Enum EditorTypes
    NotSpecified = 0
    SingleLineText
    DateAndTimePicker
    DatePicker
    TimePicker
    IntegerPicker
    ComboBoxText
    TextChoiceListText
    IntChoiceListText
    PictureButton
    MultiIntChoiceListText
    MultiIntChoiceListDropDown
    MultiIntChoiceList
    SingleReferencePicker
    MultiReferencePicker
    MultiLineText
    IntDateRangeEditor
    ImageEditor
    SingleSubReferencePicker
    MultiSubReferencePicker
    MultiTextChoiceListText
    FloatPicker
    CurrencyPicker
    MultiIntChoiceListWeightedArray
    AutoCompleteText
    MultiTextChoiceListDropDown
    MultiTextChoiceList
End Enum

Public Enum ViewerTypes
    NotSpecified = 0
    SingleLineText
    MultiLineText
    ReferenceViewer
    CommandViewer
    IntDateRangeViewer
    ImageViewer
    AttachmentViewer
    SubReferenceViewer
    SingleReferenceViewer
End Enum

Public Enum ChoiceOptions
    Restricted = 0
    Extendable
    ExtendableByDataAdmin
End Enum

Public Enum ChoiceOrderOptions
    Ascendant = 0
    Descendant
    Definition
    DefOwnAsc
    OwnAscDef
    OwnDescDef
    DefOwnDesc
End Enum

Public Enum ChoicePresentationOptions
    DropDown = 0
    RadioButtons
    SmartSearch
    ValueList
End Enum

Public Enum ViewModes
    Creating = 0
    Editing = 1
    Reading = 2
End Enum


''' <summary>
''' Numbered from 1, whereas DeploymentStages below starts Deployed at 0, so converting between the
''' two by number moves each name by one: Staged here is 2, which is Development there.
''' </summary>
Public Enum DeploymentStati
    Deployed = 1
    Staged = 2
    Development = 3
    Locked = 4
End Enum

Public Enum InteractionModes
    NotSet = 0
    NoInteraction
    UserIsNotified
    UserCanCancel
    UserMustConfirm
    UserCanRegret
    UserIsInformed
End Enum

Public Enum InteractionConsequences
    NoInteraction = 0
    ActionConfirmed
    ActionCanceled
    ActionRegretted
    ActionNotRegretted
End Enum

Public Enum HistoryTypes
    NoHistory = 0
    History
End Enum


Public Enum ItemContainerPresentationModes
    Field = 0
    Container
    Summary
    Hidden
End Enum

Public Enum SubObjectDisplayStyles
    DefaultStyle = 0
    TreeViewStyle
    TabStyle
    DebugDisableStyle
    Hidden
    SeparateRegister
    DataGridStyle
    Embedded
End Enum


Public Enum ViewContexts
    General = 0
    TimelineList
    TimelineDetail
    Schedule
    List
    Card
    Detail
    Form
End Enum

Public Enum FrameworkDataTypes
    IntType = 0
    RealType
    ExactType
    DateType
    TimeType
    TextType
    BinaryType
    LongTextType
    CollectionType
    MissingType
    TimeSpanType
    Arbitrary
    SingularDateRangeType
    CoordinateType
End Enum

''' <summary>
''' Long-backed bit flags. A value such as Hidden Or [ReadOnly] is 4 + 16 = 20. NoFlags is 0, and
''' HasFlag reports 0 as present for any value.
''' </summary>
<Flags>
Public Enum ObjectFlags As Long
    NoFlags = 0
    Resource = 1 << 0
    NotBrowsable = 1 << 1
    Hidden = 1 << 2
    RegisterFrameworkUser = 1 << 3
    [ReadOnly] = 1 << 4
    Preload = 1 << 5
    NoAttachments = 1 << 6 'Files bleiben im Datenspeicher und sind nicht verfügbar
End Enum

<Flags>
Public Enum FieldFlags As Long
    NoFlags = 0
    Secure = 1 << 0
    Advanced = 1 << 1
    Expert = 1 << 2
    Personalized = 1 << 3
    History = 1 << 4
    NotBrowsable = 1 << 5
    Hidden = 1 << 6
    QuickSearch = 1 << 7
    DeepSearch = 1 << 8
    [ReadOnly] = 1 << 9
    LocalSearch = 1 << 10
    Preload = 1 << 11
    Highlighted = 1 << 12
    Required = 1 << 13
    Reminder = 1 << 14
End Enum

<Flags>
Public Enum TextFieldFlags As Integer
    NoFlags = 0
    LongText = 1 << 0
    RichText = 1 << 1
    CodeText = 1 << 2
    IsUserEmail = 1 << 3
    AutoCollect = 1 << 4
    JsonData = 1 << 5
End Enum

<Flags>
Public Enum DateFieldFlags As Long
    NoFlags       = 0
    TimelineLow   = 1 << 0
    TimelineHigh  = 1 << 1
    DateOnly      = 1 << 2
    TimeOnly      = 1 << 3
    TimelineRoot  = 1 << 4
End Enum

Public Enum DemoSources As Integer
    Choices = 0
    Examples
    Calculated

End Enum

''' <summary>
''' Each member carries a System.ComponentModel Description attribute, which code can read by
''' reflection to show text in place of the member name.
''' </summary>
Public Enum DeploymentStages
    <Description("Deployed to customer")> Deployed = 0
    <Description("Staged to beta clients")> Staged = 1
    <Description("Internal Development")> Development = 2
End Enum


End Namespace
