' The default styles of this library's controls are in Themes/Generic.xaml of this assembly.
<Assembly: ThemeInfo(ResourceDictionaryLocation.None, ResourceDictionaryLocation.SourceAssembly)>
