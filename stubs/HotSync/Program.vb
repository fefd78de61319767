' Stand-in for the handheld's HotSync manager. It does the host's part only: it creates the conduit
' by its ProgId, as the host does, and calls BeginProcess for one sync.
Module Program
    Sub Main()
        Dim conduit As PDDirectLib.IPDClientNotify = CreateObject("StockAnalyserConduit.ConduitClass")
        conduit.BeginProcess()
    End Sub
End Module
