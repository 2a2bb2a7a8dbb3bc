' Example: the licence dialogs as the suite opens them. 007's mGlob.ShowAboutDialog evaluates the
' licence and shows the About dialog (product, version, licence state), which leads to registering
' a key and to requesting one. Run: MONO_IOMAP=all xvfb-run -a mono bin/Debug/net48/AboutDialog.exe
Imports Hyper_V_Suite_Common

Module Program
    Sub Main()
        mGlob.ShowAboutDialog(Nothing, Nothing)
    End Sub
End Module
