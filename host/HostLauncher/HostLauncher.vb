' Starts the host (the .exe named first, with the remaining arguments) in this process's root domain,
' after adding a handler for exceptions that no code catches. When a directory connection closes,
' Mono's LDAP client ends its reader thread with such an exception and aborts that thread at the same
' moment. With no handler Mono prints the exception itself, and an abort that lands while it prints
' can leave the runtime unable to suspend threads, so that later requests hang. A handler is run in
' place of the printing, shielded from the abort. App.config keeps such an exception from ending the
' process, as aspnet.config does for IIS.
Module HostLauncher
    Function Main(ByVal Args() As String) As Integer
        AddHandler AppDomain.CurrentDomain.UnhandledException, Sub(Sender, E) Console.Error.WriteLine("Unhandled exception on a background thread: " & CType(E.ExceptionObject, Exception).Message)
        Return AppDomain.CurrentDomain.ExecuteAssembly(Args(0), Args.Skip(1).ToArray())
    End Function
End Module
