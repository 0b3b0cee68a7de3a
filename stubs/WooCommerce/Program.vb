' Starts the WooCommerce store stand-in (see WooStore.vb) and serves until it is stopped.
' Arguments: [port=8089] [consumer key=ck_test] [consumer secret=cs_test] [WP user=admin] [WP password=password]
Module Program
    Sub Main(args As String())
        Dim arg = Function(i As Integer, fallback As String) If(args.Length > i, args(i), fallback)
        Dim store As New WooStore(CInt(arg(0, "8089")), arg(1, "ck_test"), arg(2, "cs_test"), arg(3, "admin"), arg(4, "password"))
        store.Start()
        Console.WriteLine("WooCommerce stand-in listening on " & store.Prefix)
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
