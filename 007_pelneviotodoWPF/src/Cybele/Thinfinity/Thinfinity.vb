Imports System.ComponentModel
Imports System.ComponentModel.DesignerSerializationVisibility
Imports System.Runtime.InteropServices


Namespace Cybele.Thinfinity
	' Interface defs


    <Guid("A5A7F58C-D83C-4C89-872E-0C51A9B5D3B0")> <InterfaceTypeAttribute(ComInterfaceType.InterfaceIsIDispatch)> Public Interface IHTMLDoc
        Sub CreateSessionURL(ByVal url As String, ByVal filename As String)
        Sub CreateComponent(ByVal Id As String, ByVal Html As String, ByVal ReplaceWnd As IntPtr)
        Function GetSafeUrl(ByVal filename As String, ByVal minutes As Integer) As String
        Sub LoadScript(ByVal url As String, ByVal filename As String)
        Sub ImportHTML(ByVal url As String, ByVal filename As String)
    End Interface

    <ComVisible(True)> <Guid("ACFC2953-37F1-479E-B405-D0BB75E156E6")> <InterfaceTypeAttribute(ComInterfaceType.InterfaceIsIDispatch)> Public Interface IJSBinding
        ''' <summary>
        ''' Set is bracketed because it is a Visual Basic keyword. The interface is COM-visible so
        ''' that .NET code can implement it and pass it to IJSProperty.OnGet or OnSet. Each call
        ''' receives the owning object and the property concerned.
        ''' </summary>
        Sub [Set](ByVal Parent As IJSObject, ByVal Prop As IJSProperty)
    End Interface

    ''' <summary>
    ''' COM-visible so that a .NET implementation can be handed to IJSMethod.OnCall. Callback then
    ''' receives the owning object and the method, whose Arguments and ReturnValue it can use.
    ''' </summary>
    <ComVisible(True)> <Guid("ADD570A0-491A-4E40-8120-57B4D1245FD3")> <InterfaceTypeAttribute(ComInterfaceType.InterfaceIsIDispatch)> Public Interface IJSCallback
        Sub Callback(ByVal Parent As IJSObject, ByVal Method As IJSMethod)
    End Interface

    Public Enum BrowserOrientation
        PORTRAIT
        LANDSCAPE
    End Enum

    ''' <summary>
    ''' The members carry implicit values 0 to 5 in declaration order, so reordering them changes
    ''' the numbers passed through COM. The type is read and set through IJSValue.DataType and
    ''' matches its AsString, AsInt, AsBool, AsFloat and AsJSON accessors.
    ''' </summary>
    Public Enum IJSDataType
        JSDT_NULL
        JSDT_STRING
        JSDT_INT
        JSDT_BOOL
        JSDT_FLOAT
        JSDT_JSON
    End Enum

    <Guid("C45D6A8F-AD4A-47BB-AC3A-C125D6D5D27E")> <InterfaceTypeAttribute(ComInterfaceType.InterfaceIsIDispatch)> Public Interface IJSMethod
        ''' <summary>
        ''' AddArgument and OnCall both return IJSMethod, so a method can be declared as one chain
        ''' of calls: arguments first, then the callback.
        ''' </summary>
        Function AddArgument(ByVal Name As String, ByVal DataType As IJSDataType) As IJSMethod
        Function OnCall(ByVal Callback As IJSCallback) As IJSMethod
        Property Name() As String
        ReadOnly Property Arguments() As IJSArguments
        ReadOnly Property ReturnValue() As IJSValue
    End Interface

    <Guid("E492419B-00AC-4A91-9AE9-9A82B07E89AE")> <InterfaceTypeAttribute(ComInterfaceType.InterfaceIsIDispatch)> Public Interface IJSNamedValue
        Inherits IJSValue
        Property Name() As String
    End Interface

    ''' <summary>
    ''' DispIds 101 and 102 are how IDispatch routes each event to its handler, so renumbering them
    ''' breaks event delivery even if the names stay the same.
    ''' </summary>
    <ComVisible(True)> <Guid("A3D640E8-CD18-4196-A1A2-C87C82B0F88B")> <InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> Public Interface IJSObjectEvents
        <DispId(101)> Sub OnExecuteMethod(ByVal Sender As IJSObject, ByVal Method As IJSMethod)
        <DispId(102)> Sub OnPropertyChange(ByVal Sender As IJSObject, ByVal Prop As IJSProperty)
    End Interface

    ''' <summary>
    ''' Through IJSNamedValue this inherits both Name and every IJSValue accessor. OnGet and OnSet
    ''' return the property itself, so both bindings can be attached in one chain.
    ''' </summary>
    <Guid("1F95C0E9-E7BF-48C9-AA35-88AD0149109B")> <InterfaceTypeAttribute(ComInterfaceType.InterfaceIsIDispatch)> Public Interface IJSProperty
        Inherits IJSNamedValue
        Function OnGet(ByVal Binding As IJSBinding) As IJSProperty
        Function OnSet(ByVal Binding As IJSBinding) As IJSProperty
    End Interface

    <Guid("6DE2E6A0-3C3A-47DC-9A93-928135EDAC90")> <InterfaceTypeAttribute(ComInterfaceType.InterfaceIsIDispatch)> Public Interface IJSValue
        ''' <summary>
        ''' DataType describes RawValue, and the typed As accessors are alternative views of that
        ''' same value.
        ''' </summary>
        Property DataType() As IJSDataType
        Property RawValue() As Object
        Property AsString() As String
        Property AsInt() As Integer
        Property AsBool() As Boolean
        Property AsFloat() As Single
        Property AsJSON() As String
    End Interface

    <Guid("D4744AE1-70CB-43DD-BEA5-A5310B2E24C6")> <InterfaceTypeAttribute(ComInterfaceType.InterfaceIsIDispatch)> Public Interface IRecTrack
        ReadOnly Property Name() As String
        ReadOnly Property Position() As Integer
    End Interface

    <Guid("AB45B615-9309-471E-A455-3FE93F88E674")> <InterfaceTypeAttribute(ComInterfaceType.InterfaceIsIDispatch)> Public Interface IRecTracks
        ''' <summary>
        ''' Default makes the indexer usable as tracks(i) without naming Item. Count gives the
        ''' number of valid indexes.
        ''' </summary>
        Default ReadOnly Property Item(ByVal Index As Integer) As IRecTrack
        ReadOnly Property Count() As Integer
    End Interface

    <Guid("D89DA2B6-B7BF-4065-80F5-6D78B331C7DD")> <InterfaceTypeAttribute(ComInterfaceType.InterfaceIsIDispatch)> Public Interface IRecorder
        Property Filename() As String
        ReadOnly Property Position() As Integer
        ReadOnly Property Count() As Integer
        ReadOnly Property State() As RecorderState
        ''' <summary>
        ''' Long is 64-bit in Visual Basic, so this is an 8-byte value in the dispatch signature.
        ''' </summary>
        Property Options() As Long
        ReadOnly Property Tracks() As IRecTracks
        Sub Rec(ByVal Label As String)
        ''' <summary>
        ''' From and To are bracketed because both are Visual Basic keywords.
        ''' </summary>
        Sub Play(ByVal [From] As Integer, ByVal [To] As Integer)
        Sub [Stop]()
    End Interface

    ''' <summary>
    ''' IFileSystemFilter and IRegistryFilter declare identical members and differ only in their
    ''' interface GUID.
    ''' </summary>
    <Guid("3FE99D2F-0CFC-43D1-B762-0C7C15EB872E")> <InterfaceTypeAttribute(ComInterfaceType.InterfaceIsIDispatch)> Public Interface IFileSystemFilter
        Property User() As String
        Property CfgFile() As String
        Property Active() As Boolean
    End Interface

    <Guid("4834F840-915B-488B-ADEA-98890A04CEE6")> <InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> Public Interface IRegistryFilter
        Property User() As String
        Property CfgFile() As String
        Property Active() As Boolean
    End Interface

    ''' <summary>
    ''' The first four members take implicit values 0 to 3. DRAG_Error is pinned to 99, so adding
    ''' members before it leaves its value unchanged.
    ''' </summary>
    Public Enum DragAction
        DRAG_Start
        DRAG_Over
        DRAG_Drop
        DRAG_Cancel
        DRAG_Error = 99
    End Enum

    ''' <summary>
    ''' The ByRef parameters let a handler pass values back to the caller. For example,
    ''' OnGetUploadDir can set Directory and Handled, and OnBrowserResize can change the reported
    ''' size. The DispIds 101 to 107 and 201 must not change, because event delivery matches on
    ''' them.
    ''' </summary>
    <ComVisible(True)> <Guid("1C5700BC-2317-4062-B614-0A4E286CFE68")> <InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> Public Interface IEvents
        <DispIdAttribute(101)> Sub OnGetUploadDir(ByRef Directory As String, ByRef Handled As Boolean)
        <DispIdAttribute(102)> Sub OnBrowserResize(ByRef Width As Integer, ByRef Height As Integer, ByRef ResizeMaximized As Boolean)
        <DispIdAttribute(103)> Sub OnClose()
        <DispIdAttribute(104)> Sub OnReceiveMessage(ByVal Data As String)
        <DispIdAttribute(105)> Sub OnDownloadEnd(ByVal Filename As String)
        <DispIdAttribute(106)> Sub OnRecorderChanged()
        <DispIdAttribute(107)> Sub OnUploadEnd(ByVal Filename As String)
        <DispIdAttribute(201)> Sub OnDragFile(ByVal Action As DragAction, ByVal X As Integer, ByVal Y As Integer, ByVal Filenames As String)
    End Interface

End Namespace
