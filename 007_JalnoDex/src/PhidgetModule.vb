''' <summary>
''' Holds the bundle group name that Bundler.ProcessCmds sets before commands run.
''' </summary>
Module PhidgetModule
    Public BundleGrp As String
End Module
