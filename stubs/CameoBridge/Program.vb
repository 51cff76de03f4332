' Stand-in for the Cameo 4 bridge CameoBridge/ar_cameo_bridge.exe that the Cutting Studio's CUT
' runs (CutCameo4Async). No Cameo is here: the job is checked and summed up, not cut.
Module Program
    Function Main(args As String()) As Integer
        Return BridgeJob.Run(args, "Cameo 4")
    End Function
End Module
