''' <summary>
''' Run as LiveUpdate.exe from an update package: writes its arguments to LiveUpdate.exe.args.
''' </summary>
Module FakeLiveUpdate
    Sub Main(ByVal args As String())
        File.WriteAllText(Reflection.Assembly.GetEntryAssembly().Location & ".args", String.Join("|", args))
    End Sub
End Module
