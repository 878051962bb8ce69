' The default styles of this assembly's controls (those that set DefaultStyleKey) are in
' Themes/Generic.xaml.
<Assembly: ThemeInfo(ResourceDictionaryLocation.None, ResourceDictionaryLocation.SourceAssembly)>
