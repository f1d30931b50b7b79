''' <summary>
''' HillFiscal1 as a caller uses it, against the fiscal printer stand-in.
''' </summary>
Public Class HillFiscalTests
    <Fact>
    Sub PrepareCommandAppendsChecksumOfBytesAfterTheFirst()
        ' 37 + 32 + 107 + 73 + 5 = 254 = 00FEh: nibbles 0, 0, 15, 14 plus 48.
        Dim frame As String = Chr(1) & Chr(37) & Chr(32) & Chr(107) & "I" & Chr(5)
        Assert.Equal(frame & "00?>" & Chr(3), New HillFiscal1().PrepareCommandFP600(frame))
    End Sub

    <Fact>
    Sub UserCommandSendsABatchOnItsOwnPort()
        ' The first reply comes in two reads; the second, whole, must not be read with its part.
        Using printer As New StandIn("FP550", "--articles 3 --serial AB987654 --split 107")
            ' No port is opened here; UserCommandFP600 opens Port itself and, as the next test
            ' shows, releases it afterwards.
            Dim fiscal As New HillFiscal1 With {.Port = printer.Port, .BaudRate = "19200"}
            ' Commands are split at vbLf, each written as number;data, and the replies are keyed
            ' from 1 in the order the commands were sent.
            Dim replies = fiscal.UserCommandFP600("107;I" & vbLf & "90;")
            Assert.Equal("I,65023,3", replies(1).sResponse)
            Assert.Equal("AB987654", replies(2).sResponse.Split(","c)(4))
        End Using
    End Sub

    <Fact>
    Sub PortKeptOpenUntilClosePort()
        Using printer As New StandIn("GP", "--articles 2")
            Using fiscal As New HillFiscal1(eFiscalRegisterType.GP, "", printer.Port, "19200")
                Assert.Equal("P", fiscal.UserCommandFP600_PortOpened("107;PА7,2.50,Hleb")(1).sResponse)
                Assert.Equal("I,20000,3", fiscal.UserCommandFP600_PortOpened("107;I")(1).sResponse)
                fiscal.ClosePort()
                Assert.False(fiscal.spFP600.IsOpen)
                ' Disposed here and again at End Using, so a second Dispose must not throw.
                fiscal.Dispose()
            End Using
        End Using
    End Sub

    <Fact>
    Sub PortOpenedByTheConstructorIsReleasedForUserCommandAndByDispose()
        Using printer As New StandIn("GP", "--articles 2")
            Using fiscal As New HillFiscal1(eFiscalRegisterType.GP, "", printer.Port, "19200")
                Assert.Equal("I,20000,2", fiscal.UserCommandFP600("107;I")(1).sResponse)
            End Using
            Dim held As New HillFiscal1(eFiscalRegisterType.GP, "", printer.Port, "19200")
            held.Dispose()
            ' ArticleCount opens the port once more, which works only after held.Dispose has
            ' released it.
            Assert.Equal(2, printer.ArticleCount())
        End Using
    End Sub

    <Fact>
    Sub NoDeviceLeavesResponsesUnsent()
        Dim fiscal As New HillFiscal1 With {.Port = "/nonexistent/port", .BaudRate = "19200"}
        Dim replies = fiscal.UserCommandFP600("76;" & vbLf & "107;I")
        ' With no device, both commands keep sResponse "0,0", the value they have before any
        ' reply.
        Assert.Equal({"0,0", "0,0"}, replies.Values.Select(Function(c) c.sResponse))
    End Sub

    <Fact>
    Sub RetStatusNamesTheErrorBitOrNothing()
        Dim fiscal As New HillFiscal1
        ' In the second status byte, A0h sets 20h beside the constant 80h bit, and RetStatus names
        ' that bit; with only 80h bytes it returns an empty string.
        Assert.Equal("Podignut poklopac", fiscal.RetStatus({&H80, &HA0, &H80, &H80, &H80, &H80}))
        Assert.Equal("", fiscal.RetStatus({&H80, &H80, &H80, &H80, &H80, &H80}))
    End Sub
End Class
