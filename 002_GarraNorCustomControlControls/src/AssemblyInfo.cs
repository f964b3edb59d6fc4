using System.Windows;

// Generic.xaml in this assembly holds the default styles of ImageCombox and TimeEditer.
[assembly: ThemeInfo(ResourceDictionaryLocation.None, ResourceDictionaryLocation.SourceAssembly)]
