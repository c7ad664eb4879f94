''' <summary>
''' Reports the settings of a Boolean switch and a trace switch, both read by name from the
''' application configuration, then tests each TraceSwitch level flag (these are cumulative, so a
''' higher level also passes the lower checks) and waits for Enter.
''' </summary>
Module Module1
    Dim bs As BooleanSwitch = New BooleanSwitch("myBooleanSwitch", "A Boolean Switch")
    Dim ts As TraceSwitch = New TraceSwitch("myTraceSwitch", "A Trace Switch")

    Sub Main()
        Console.WriteLine("The boolean switch is enabled: {0}", bs.Enabled)
        Console.WriteLine("The trace switch level: {0}", ts.Level)
        If ts.TraceError Then
            Console.WriteLine("Trace level allows errors")
        End If
        If ts.TraceInfo Then
            Console.WriteLine("Trace level allows infomation")
        End If
        If ts.TraceVerbose Then
            Console.WriteLine("Trace level is verbose")
        End If
        If ts.TraceWarning Then
            Console.WriteLine("Trace level allows warnings")
        End If
        Console.ReadLine()
    End Sub

End Module
