''' <summary>
''' Builds a request, then sends a configuration through Serialize and TryParse as a caller would.
''' </summary>
Module Program

    ''' <summary>
    ''' BuildCommand20 returns a five-byte request with only the first byte set, so this prints
    ''' 14-00-00-00-00.
    ''' </summary>
    Sub Main()
        Dim protocol As New PumpProtocol()
        Console.WriteLine("request:       " & BitConverter.ToString(protocol.BuildCommand20()))

        Dim settings As New PumpProtocol.ConfigurationMessage()
        settings.ControlMode = New PumpProtocol.ConfigurationMessage.ControlModeFlags With {.ManualMode = True}
        settings.FlowPerPulse = 4
        settings.ReferenceRpm = 1000
        settings.Temperature1Alarm = 60.5
        settings.MaxTemperature = 90
        settings.Enabled = True

        ' Serialize returns a 100-byte frame. Only the first 49 bytes are printed, which is the
        ' length the configuration tests pass to TryParse.
        Dim frame As Byte() = settings.Serialize()
        Console.WriteLine("frame:         " & BitConverter.ToString(frame, 0, 49))

        ' A separate instance parses the frame, so each printed value has gone through the byte
        ' layout instead of being read back from settings.
        Dim received As New PumpProtocol.ConfigurationMessage()
        Console.WriteLine("parsed:        " & received.TryParse(frame))
        Console.WriteLine("manual:        " & received.ControlMode.ManualMode)
        Console.WriteLine("flow/pulse:    " & received.FlowPerPulse)
        Console.WriteLine("reference rpm: " & received.ReferenceRpm)
        Console.WriteLine("alarm 1:       " & received.Temperature1Alarm)
        Console.WriteLine("max temp:      " & received.MaxTemperature)
        Console.WriteLine("enabled:       " & received.Enabled)
    End Sub

End Module
