' Drives a serial device through fixed byte frames and tracks its answers in module-level fields.
' UniMosOpen opens a COM port at 38400 baud, and Suche scans other ports when needed. A port is
' accepted only once UniMosPort1_DataReceived has parsed a pump-state frame; that handler also
' sets get_switch, get_pump, get_cal and move from the frames it parses. The public UniMos*
' functions wrap the command subs, return 1 or 0, and skip repeated manual moves through lastcall.
' Move_A starts a 100 ms timer whose ticks send descents and end in Move_M once get_switch reads
' "e". The UniMos_Get* functions read or spin on these flags, which the caller's thread, the
' serial event thread and the timer thread all share.
Imports log4net
Imports System.IO.Ports
Public Module UniMos_C01

    ''' <summary>
    ''' All debug and info lines of this module go to this single log4net logger, named after the
    ''' module.
    ''' </summary>
    Public logger As ILog = LogManager.GetLogger("UniMos_C01")

    '-----------------------------------------------------------------------------------------------------------------------------------------------
    '--------------------------------------------------- Stand Stand vom 18.11.2014 --------------------------------------------------------------
    '-----------------------------------------------------------------------------------------------------------------------------------------------

    Public WithEvents UniMosPort1 As New SerialPort

    Public pufferstring As String
    ''' <summary>
    ''' Set True by Suche once a scanned port answered within its polling window; it ends the scan
    ''' and decides whether the port is closed afterwards.
    ''' </summary>
    Public portsuche As Boolean
    ''' <summary>
    ''' Becomes True only in UniMosPort1_DataReceived, when a frame with a valid check value reports
    ''' the pump state. UniMosOpen and Suche clear it and then poll it every 2 seconds to decide
    ''' whether the opened port is the device.
    ''' </summary>
    Public pump_exist As Boolean

    ''' <summary>
    ''' Holds the port number being tried in Suche as text; each pass converts it to Double, adds 1
    ''' and stores it back as a string.
    ''' </summary>
    Public com_suche As String

    ''' <summary>
    ''' Result returned by UniMosOpen. It is empty when nothing answered and no port opened during
    ''' the search, and holds the port number as text (e.g. "5") on success. It is "no" when Suche
    ''' opened some port but none answered.
    ''' </summary>
    Public get_UsedCom As String
    '
    Public USBPort As String
    '

    Public ret_Cal As String

    Public ret_MoveUp_S As String
    Public ret_MoveUp_L As String
    Public ret_MoveDown_S As String
    Public ret_MoveDown_L As String

    Public ret_Move_D As String
    Public ret_Move_Stopp As String

    Public ret_Pump_on As String
    Public ret_Pump_off As String

    Public ret_State_Pump As String

    Public ret_MoveUp_G As String
    Public ret_MoveDown_G As String

    Public ret_Move_Mess As String

    '------------------------------------------------ Abfrageergebnisse/Statuserkennung ------------------------------------------------------------
    '-----------------------------------------------------------------------------------------------------------------------------------------------

    Public get_switch As String
    ''' <summary>
    ''' Last pump state seen in a received frame, either "p_on" or "p_off". UniMosOpen resets it to
    ''' empty, and UniMos_GetPump returns it as it stands.
    ''' </summary>
    Public get_pump As String
    ''' <summary>
    ''' Set to "cal_end" only in UniMosPort1_DataReceived, when a frame matches the calibration
    ''' pattern and the check value that includes Wert6.
    ''' </summary>
    Public get_cal As String
    ''' <summary>
    ''' Becomes "a" when Move_M finishes, and UniMos_GetMess spins until it holds that value.
    ''' DelSwitch, MoveUp_G, MoveDown_G and UniMosOpen clear it again.
    ''' </summary>
    Public get_mess As String


    ''' <summary>
    ''' Wert1 to Wert7 hold the numeric bytes of the last parsed frame, with Wert1 being the frame's
    ''' first byte. Wert7 is refreshed only when the sixth byte is not 13; otherwise it keeps the
    ''' value from an earlier frame.
    ''' </summary>
    Public Wert1, Wert2, Wert3, Wert4, Wert5, Wert6, Wert7 As Integer
    Public Summe1, Summe2, Summe3, Summe4 As Integer
    ''' <summary>
    ''' Pruefsumme1 and Pruefsumme2 are expected check values computed from Wert1 to Wert5 plus 13.
    ''' Pruefsumme3 also adds Wert6 and is compared with Wert7.
    ''' </summary>
    Public Pruefsumme1, Pruefsumme2, Pruefsumme3, Pruefsumme4 As Integer

    ''' <summary>
    ''' Collects the frame being received as decimal text, each byte preceded by a space, so a frame
    ''' reads like " 2 10 20 36 101 74 13".
    ''' </summary>
    Dim inByte As String = "" 'löschen bzw. reset Empfangsstring
    ''' <summary>
    ''' Holds the last complete frame text, copied from inByte when a 13 arrives; only this copy is
    ''' split and parsed.
    ''' </summary>
    Dim Empfang1 As String = "" 'dient zum Ablegen des Buffer Empfangsstring

    ''' <summary>
    ''' The Integer from ReadByte is stored here as text through implicit conversion, which is why
    ''' it is compared with the string "13".
    ''' </summary>
    Dim returnvalue As String

    Public MoveUp_S_Sperre As Boolean

    Public WithEvents TimerMoveUp_S As New System.Timers.Timer

    ''' <summary>
    ''' Runs the Move_A sequence. AutoReset is left at its default of True, so Elapsed is raised
    ''' every Interval ms on a thread-pool thread until EndTimer disables it.
    ''' </summary>
    Public WithEvents Timer_Mess As New System.Timers.Timer

    Public ZaehlerUP_S As Integer

    ''' <summary>
    ''' Tick count of the current Move_A run, reset to 0 by Move_A and raised by one per Elapsed
    ''' event; tick n falls about n × 100 ms after the start.
    ''' </summary>
    Public ZaehlerMess As Integer
    'same as in uniMos.
    Public ZaehlerMess_Max As Integer

    ''' <summary>
    ''' Code of the last manual move sent: 1 MoveUp_S, 2 MoveUp_L, 3 MoveDown_S, 4 MoveDown_L, 0
    ''' none. The UniMosMove* wrappers skip a request equal to it. Only UniMosOpen, Move_M and Stopp
    ''' set it back to 0.
    ''' </summary>
    Public lastcall As Integer

    ''' <summary>
    ''' True when the last parsed frame has 36 as its fourth value and 109, 114, 82, 104 or 72 as
    ''' its fifth; any other parsed frame sets it False.
    ''' </summary>
    Public move As Boolean = False

    Public Messen As New Object 'Threads vermeiden
    Public MessTimer As New Object 'Threads vermeiden
    Public Antastung As New Object 'Threads vermeiden
    Public HochL As New Object 'Threads vermeiden
    Public HochL_Timer As New Object 'Threads vermeiden
    Public HochS As New Object 'Threads vermeiden
    Public HochS_Timer As New Object 'Threads vermeiden


    ''' <summary>
    ''' Returns the port number as text when the device answered on COM&lt;ComUniMos&gt;; otherwise
    ''' it returns whatever Suche left in get_UsedCom. Errors while opening the port are swallowed,
    ''' so a port that cannot be opened leads straight to Suche rather than to an exception.
    ''' </summary>
    Public Function UniMosOpen(ByVal ComUniMos As Integer) As String


        ' Clearing these flags first means any value seen later comes from frames received after
        ' this call; the wait below polls pump_exist.
        portsuche = False

        pump_exist = False

        get_UsedCom = ""
        get_pump = ""

        get_switch = ""

        get_mess = ""

        ' With lastcall at 0, the next UniMosMove* call sends its command.
        lastcall = 0

        'Screen and pc/noteboock should not go into standby

        Try
            Call SuppressStandby()
        Catch ex As Exception
        End Try

        Try

            ' Closing first allows PortName to be changed on a port left open by an earlier call,
            ' since SerialPort only accepts a new PortName while closed.
            UniMosPort1.Close()

            ' The number is appended as text, so 4 gives "COM4".
            UniMosPort1.PortName = "COM" & ComUniMos
            UniMosPort1.BaudRate = 38400
            UniMosPort1.DataBits = 8
            UniMosPort1.Parity = Parity.None
            UniMosPort1.StopBits = StopBits.One
            UniMosPort1.Handshake = Handshake.None
            ' Encoding only affects text reads and writes; every frame here goes through
            ' BaseStream.Write and ReadByte as raw bytes.
            UniMosPort1.Encoding = System.Text.Encoding.Default

            UniMosPort1.Open()

        Catch

        End Try

        Try


            If UniMosPort1.IsOpen = True Then

                ' Polls up to five times, 2 seconds apart, so the port gets about 10 seconds to
                ' produce a pump-state frame. The flag is set on the serial event thread by
                ' UniMosPort1_DataReceived.
                For i = 1 To 5

                    System.Threading.Thread.Sleep(2000)
                    If pump_exist = True Then

                        ' The Integer is converted to String, so the caller gets the port number
                        ' as text, e.g. "4".
                        get_UsedCom = ComUniMos

                        ' Once the port is accepted, Pump_off and then MoveUp_S are sent. MoveUp_S
                        ' also sets lastcall to 1 and clears get_switch and get_mess.
                        Call Pump_off()
                        Call MoveUp_S()

                        Exit For

                    ElseIf pump_exist = False Then
                        ' The port is given up only after the fifth empty poll. Suche then scans
                        ' COM3 to COM52, whatever number was passed in.
                        If i = 5 Then
                            UniMosPort1.Close()
                            System.Threading.Thread.Sleep(2000)
                            Call Suche()
                        End If
                    End If

                Next

            ElseIf UniMosPort1.IsOpen = False Then


                ' Reached when the requested port could not be opened, for example when no port
                ' with that number exists.
                Call Suche()

            End If

        Catch ex As Exception

        End Try

        ' Returns the value left by the steps above: empty, the port number, or "no" from Suche.
        Return get_UsedCom

    End Function
    '

    Public Sub Suche()

        ' com_suche is a String, so 2 is stored as "2". The first pass adds 1, so the scan starts
        ' at COM3 and ends at COM52 after 50 passes.
        com_suche = 2

        'Suchen wenn nicht portname gefunden wurde
        Try

            ' Each port that opens costs up to 10 seconds of polling. A full scan over many
            ' opening ports can therefore take up to 50 × 10 s = 500 s for polling alone.
            For pi = 1 To 50

                com_suche = CDbl(com_suche) + 1

                Try

                    ' A port left open by the previous pass is closed before its name changes. A
                    ' port that fails to open is passed over by the empty Catch, leaving IsOpen
                    ' False.
                    UniMosPort1.Close()

                    UniMosPort1.PortName = "COM" & com_suche
                    UniMosPort1.BaudRate = 38400
                    UniMosPort1.DataBits = 8
                    UniMosPort1.Parity = Parity.None
                    UniMosPort1.StopBits = StopBits.One
                    UniMosPort1.Handshake = Handshake.None
                    UniMosPort1.Encoding = System.Text.Encoding.Default
                    UniMosPort1.Open()
                Catch

                End Try

                If UniMosPort1.IsOpen = True Then

                    ' Cleared for each port, so that an answer received on an earlier port cannot
                    ' mark this one as found.
                    pump_exist = False
                    ' Uses the same 5 × 2 s wait as UniMosOpen. Each empty poll sets get_UsedCom
                    ' to "no", so it stays "no" after a silent port unless a later port answers.
                    For i = 1 To 5

                        System.Threading.Thread.Sleep(2000)
                        If pump_exist = True Then

                            portsuche = True
                            ' Stores the number that was just tried, as text.
                            get_UsedCom = com_suche

                            Exit For

                        ElseIf pump_exist = False Then
                            portsuche = False

                            get_UsedCom = "no"
                        End If
                    Next
                End If

                ' Stops the scan at the first port that answered. Otherwise the next number is
                ' tried, and the silent port stays open until the Close at the start of the next
                ' pass.
                If portsuche = True Then

                    Exit For

                End If
            Next

            ' A port that opened but did not answer is not the device, so it is closed. These run
            ' whether or not a port was found. On a closed port the write throws and is swallowed
            ' inside those subs.
            If portsuche = False Then UniMosPort1.Close()
            Call Pump_off()
            Call MoveUp_S()

        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Sends MoveUp_S and then Pump_off before closing the port. Those subs catch their own errors,
    ''' so 0 is returned only when an exception reaches this level, such as one from Close.
    ''' </summary>
    Public Function UniMosClose() As Integer

        Try

            Call MoveUp_S()
            Call Pump_off()

            UniMosPort1.Close()

            Return 1

        Catch ex As Exception
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Every UniMos* wrapper below follows this pattern: call the sub, log, return 1, and return 0
    ''' only if an exception reaches this Catch. The inner subs catch their own write errors, so
    ''' those errors do not reach it. The end of calibration shows up later in get_cal.
    ''' </summary>
    Public Function UniMosCal() As Integer

        Try

            Call Cal()

            logger.Debug("Cal() extern")

            Return 1

        Catch ex As Exception
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Repeated calls are collapsed: if lastcall is already 1, nothing is sent and only the ***
    ''' line is logged. Example: two calls in a row send one burst of frames, but a Stopp in between
    ''' makes the second call send again.
    ''' </summary>
    Public Function UniMosMoveUp_S() As Integer

        Try

            If lastcall = 1 Then

                logger.Debug("Schnell hoch() ***")

            ElseIf lastcall <> 1 Then
                Call MoveUp_S()

                logger.Debug("Schnell hoch() extern")
            End If

            Return 1

        Catch ex As Exception
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Same repeat check as UniMosMoveUp_S, keyed on lastcall 2.
    ''' </summary>
    Public Function UniMosMoveUp_L() As Integer

        Try

            If lastcall = 2 Then

                logger.Debug("Langsam hoch() ***")

            ElseIf lastcall <> 2 Then
                Call MoveUp_L()

                logger.Debug("Langsam hoch() extern")
            End If

            Return 1

        Catch ex As Exception
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Same repeat check, keyed on lastcall 3.
    ''' </summary>
    Public Function UniMosMoveDown_S() As Integer

        Try

            If lastcall = 3 Then

                logger.Debug("Schnell runter() +***")

            ElseIf lastcall <> 3 Then

                Call MoveDown_S()

                logger.Debug("Schnell runter() extern")

            End If
            Return 1

        Catch ex As Exception
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Same repeat check, keyed on lastcall 4.
    ''' </summary>
    Public Function UniMosMoveDown_L() As Integer

        Try

            If lastcall = 4 Then

                logger.Debug("Langsam runter() ***")

            ElseIf lastcall <> 4 Then
                Call MoveDown_L()

                logger.Debug("Langsam runter() extern")
            End If

            Return 1

        Catch ex As Exception
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' No repeat check here. MoveUp_G leaves lastcall unchanged, so later manual-move wrappers
    ''' still compare against the last manual move.
    ''' </summary>
    Public Function UniMosMoveUp_G(ByVal vh As Integer) As Integer

        Try

            Call MoveUp_G(vh)

            logger.Debug("Fahren Geschwindigkeit hoch() extern")

            Return 1

        Catch ex As Exception
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Same as UniMosMoveUp_G for the downward frames chosen by MoveDown_G.
    ''' </summary>
    Public Function UniMosMoveDown_G(ByVal vr As Integer) As Integer

        Try

            Call MoveDown_G(vr)

            logger.Debug("Fahren Geschwindigkeit runter() extern")

            Return 1

        Catch ex As Exception
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Move_D neither sets lastcall nor clears the flags.
    ''' </summary>
    Public Function UniMosMove_D() As Integer

        Try

            Call Move_D()

            logger.Debug("Dauerfahren() extern")

            Return 1

        Catch ex As Exception
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Runs Move_M on the caller's thread: it stops the Move_A timer, sends its frames, sends
    ''' Pump_off twice and sets get_mess to "a".
    ''' </summary>
    Public Function UniMosMove_M() As Integer

        Try

            Call Move_M()

            logger.Debug("Funktion Move_M()")

            Return 1

        Catch ex As Exception
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Returns as soon as the timer has started, and the sequence continues in Timer_Mess_Elapsed.
    ''' get_mess is not cleared here but by DelSwitch on the first tick, about 100 ms later.
    ''' </summary>
    Public Function UniMosMove_A() As Integer

        Try

            Call Move_A()

            logger.Debug("Messen mit Antastung() extern")

            Return 1

        Catch ex As Exception
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Stopp resets lastcall before writing, so the next manual-move wrapper call sends its
    ''' command.
    ''' </summary>
    Public Function UniMosMove_Stopp() As Integer

        Try

            Call Stopp()

            logger.Debug("Stopp() extern")

            Return 1

        Catch ex As Exception
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Sending this frame does not change get_pump, which changes only when a pump-state frame is
    ''' parsed.
    ''' </summary>
    Public Function UniMosPump_on() As Integer

        Try

            Call Pump_on()

            logger.Debug("Pumpe ein() extern")

            Return 1

        Catch ex As Exception
            Return 0
        End Try

    End Function

    Public Function UniMosPump_off() As Integer

        Try

            Call Pump_off()

            logger.Debug("Pumpe aus() extern")

            Return 1

        Catch ex As Exception
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Only sends the query. Any pump-state frame that arrives is parsed by
    ''' UniMosPort1_DataReceived and can be read back with UniMos_GetPump.
    ''' </summary>
    Public Function UniMosState_pump() As Integer

        Try

            Call State_pump()

            logger.Debug("Status Pumpe() extern")

            Return 1

        Catch ex As Exception
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Exposes DelSwitch, so a caller can clear get_switch and get_mess before waiting on them.
    ''' </summary>
    Public Function UniMos_DELSwitch() As Integer

        Try

            Call DelSwitch()

            logger.Debug("DelSwitch() extern")

            Return 1

        Catch ex As Exception
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Unlike MoveDown_L, this sends one 9-byte frame straight to the port, with no pause, no
    ''' lastcall change and no clearing of the flags. A write error reaches this Catch, so 0 means
    ''' the write threw, e.g. on a closed port.
    ''' </summary>
    Public Function UniMosSend_MoveDown_L() As Integer

        Try

            'Langsam runter()
            Dim sendcom(8) As Byte
            sendcom(0) = 2 ' STX (Start of Text)
            sendcom(1) = 57
            sendcom(2) = 48
            sendcom(3) = 70
            sendcom(4) = 114
            sendcom(5) = 53
            sendcom(6) = 56
            sendcom(7) = 99
            sendcom(8) = 13 'End

            UniMosPort1.BaseStream.Write(sendcom, 0, sendcom.Length)

            Return 1

        Catch ex As Exception
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Same single direct write as UniMosSend_MoveDown_L, with a different fixed 9-byte frame;
    ''' lastcall and the flags are left unchanged.
    ''' </summary>
    Public Function UniMosSend_MoveUp_L() As Integer

        Try

            'Langsam hoch()
            Dim sendcom(8) As Byte
            sendcom(0) = 2 ' STX (Start of Text)
            sendcom(1) = 57
            sendcom(2) = 48
            sendcom(3) = 70
            sendcom(4) = 104
            sendcom(5) = 51
            sendcom(6) = 53
            sendcom(7) = 114
            sendcom(8) = 13 'End

            UniMosPort1.BaseStream.Write(sendcom, 0, sendcom.Length)

            Return 1

        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Same single direct write; unlike Move_M, it does not stop the timer, send Pump_off or set
    ''' get_mess.
    ''' </summary>
    Public Function UniMosSend_Move_M() As Integer

        Try

            'Messkraft halten
            Dim sendcom(8) As Byte
            sendcom(0) = 2 ' STX (Start of Text)
            sendcom(1) = 57
            sendcom(2) = 48
            sendcom(3) = 70
            sendcom(4) = 109
            sendcom(5) = 50
            sendcom(6) = 49
            sendcom(7) = 114
            sendcom(8) = 13 'End

            UniMosPort1.BaseStream.Write(sendcom, 0, sendcom.Length)

            Return 1

        Catch ex As Exception

            Return 0

        End Try

    End Function

    ''' <summary>
    ''' Clears both result flags, so that UniMos_GetSwitch and UniMos_GetMess report only what
    ''' arrives or happens after this point. The move subs call it right after sending.
    ''' </summary>
    Public Sub DelSwitch()

        Try

            get_switch = ""
            get_mess = ""

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Sends the Up_S frame three times, 100 ms apart, so the call takes about 200 ms. Each Up_S
    ''' catches its own error, so one failed write does not stop the other two.
    ''' </summary>
    Public Sub MoveUp_S()

        Try

            Call Up_S()
            System.Threading.Thread.Sleep(100)
            Call Up_S()
            System.Threading.Thread.Sleep(100)
            Call Up_S()

            ' Set after all three sends, so the UniMosMoveUp_S wrapper skips the next request for
            ' the same move.
            lastcall = 1

            ' Any get_switch value from before the move is dropped here; a new value needs a new
            ' frame parsed by UniMosPort1_DataReceived.
            Call DelSwitch()

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Writes one fixed 6-byte frame, starting with 2 and ending with 13, straight to BaseStream.
    ''' On a closed port Write throws, and the empty Catch drops the error, so callers see none.
    ''' </summary>
    Public Sub Up_S()

        Try

            Dim sendcom(5) As Byte 'Byte Sender

            sendcom(0) = 2 'STX (Start of Text)
            sendcom(1) = 54
            sendcom(2) = 48
            sendcom(3) = 72
            sendcom(4) = 67
            sendcom(5) = 13 ' End

            UniMosPort1.BaseStream.Write(sendcom, 0, sendcom.Length)

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Same three-send pattern as MoveUp_S with the Up_L frame, recording lastcall 2.
    ''' </summary>
    Public Sub MoveUp_L()

        Try

            Call Up_L()
            System.Threading.Thread.Sleep(100)
            Call Up_L()
            System.Threading.Thread.Sleep(100)
            Call Up_L()

            lastcall = 2

            Call DelSwitch()

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Same framing and error handling as Up_S, with a different fixed payload.
    ''' </summary>
    Public Sub Up_L()

        Try

            Dim sendcom(5) As Byte 'Byte Sender

            sendcom(0) = 2 'STX (Start of Text)
            sendcom(1) = 54
            sendcom(2) = 48
            sendcom(3) = 104
            sendcom(4) = 35
            sendcom(5) = 13 ' End

            UniMosPort1.BaseStream.Write(sendcom, 0, sendcom.Length)

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Sends Down_S only once, then pauses 100 ms before recording lastcall 3 and clearing the
    ''' flags.
    ''' </summary>
    Public Sub MoveDown_S()

        Try

            Call Down_S()
            System.Threading.Thread.Sleep(100)

            lastcall = 3

            Call DelSwitch()

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Same framing and error handling as Up_S.
    ''' </summary>
    Public Sub Down_S()

        Try

            Dim sendcom(5) As Byte 'Byte Sender

            sendcom(0) = 2 'STX (Start of Text)
            sendcom(1) = 54
            sendcom(2) = 48
            sendcom(3) = 82
            sendcom(4) = 57
            sendcom(5) = 13 ' End

            UniMosPort1.BaseStream.Write(sendcom, 0, sendcom.Length)

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Sends Down_L once, pauses 100 ms, records lastcall 4 and clears the flags.
    ''' Timer_Mess_Elapsed calls Down_L directly instead, so its sends leave lastcall as it is.
    ''' </summary>
    Public Sub MoveDown_L()

        Try

            Call Down_L()
            System.Threading.Thread.Sleep(100)

            lastcall = 4

            Call DelSwitch()

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Same framing as Up_S. Both MoveDown_L and the Move_A tick sequence use this frame.
    ''' </summary>
    Public Sub Down_L()

        Try

            Dim sendcom(5) As Byte 'Byte Sender

            sendcom(0) = 2 'STX (Start of Text)
            sendcom(1) = 54
            sendcom(2) = 48
            sendcom(3) = 114
            sendcom(4) = 25
            sendcom(5) = 13 ' End

            UniMosPort1.BaseStream.Write(sendcom, 0, sendcom.Length)

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' EndTimer first stops any run still in progress, so restarting the same timer begins a fresh
    ''' count from tick 1.
    ''' </summary>
    Public Sub Move_A()

        Try

            Call EndTimer()

            'Initiialisierung des Zählers 
            ZaehlerMess = 0

            'gleicher Wert wie in uniMos für stopp
            ZaehlerMess_Max = 40


            'Timer mit erster Verzögerung starten
            Timer_Mess.Interval = 100
            ' The first Elapsed fires after 100 ms and then every 100 ms, so ZaehlerMess_Max 40
            ' caps a run at about 4 seconds.
            Timer_Mess.Start()

        Catch

        End Try

    End Sub

    ''' <summary>
    ''' One tick per 100 ms. Ticks 1 and 3 send Down_L and clear the flags, and ticks 5, 10 and 15
    ''' to 39 end the run with Move_M once get_switch is "e". Ticks 15 and 17 also resend Down_L
    ''' while no "e" has been seen, and tick 40 ends the run in any case. All other ticks do
    ''' nothing.
    ''' </summary>
    Public Sub Timer_Mess_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles Timer_Mess.Elapsed

        Try

            ' The count rises before the checks, so the first event sees 1.
            ZaehlerMess = ZaehlerMess + 1

            'richtige Reihenfolge der Aufrufe muss gewährleistet sein
            'hierbei handelt es sich um die Zeitverzögerung

            If ZaehlerMess = 1 Then

                ' Down_L is called directly, so lastcall does not change; DelSwitch then drops any
                ' switch state reported before the descent.
                Call Down_L()

                Call DelSwitch()

                logger.InfoFormat("ZaehlerMess: {0}", ZaehlerMess)

                ' Exit Sub only returns from this event; the timer keeps raising further ticks.
                Exit Sub


            ElseIf ZaehlerMess = 3 Then

                ' The second clearing, about 200 ms after the first, means the check at tick 5
                ' sees only frames parsed after tick 3.
                Call Down_L()
                Call DelSwitch()

                logger.InfoFormat("ZaehlerMess: {0}", ZaehlerMess)

                Exit Sub

            ElseIf ZaehlerMess = 5 Then

                'Bewegung abwärts prüfen, auf Schalter prüfen
                If get_switch = "e" Then

                    ' get_switch "e" is set by UniMosPort1_DataReceived from a frame whose check
                    ' value matched. Move_M also calls EndTimer, so the call below repeats the
                    ' stop.
                    Call Move_M()

                    Call EndTimer()

                    logger.InfoFormat("ZaehlerMess: {0}", ZaehlerMess)

                    Exit Sub

                End If

            ElseIf ZaehlerMess = 10 Then

                If get_switch = "e" Then

                    Call Move_M()

                    Call EndTimer()

                    logger.InfoFormat("ZaehlerMess: {0}", ZaehlerMess)

                    Exit Sub

                End If

            ElseIf ZaehlerMess = 15 Then

                If get_switch = "e" Then

                    Call Move_M()

                    Call EndTimer()

                    logger.InfoFormat("ZaehlerMess: {0}", ZaehlerMess)

                    Exit Sub
                Else

                    ' If no "e" has arrived by tick 15 (about 1.5 s), Down_L is sent again without
                    ' clearing the flags, so an "e" arriving from then on still ends the run.
                    Call Down_L()
                End If

            ElseIf ZaehlerMess = 17 Then

                If get_switch = "e" Then

                    Call Move_M()

                    Call EndTimer()

                    logger.InfoFormat("ZaehlerMess: {0}", ZaehlerMess)

                    Exit Sub
                Else

                    Call Down_L()

                End If


            ElseIf ZaehlerMess > 17 And ZaehlerMess < ZaehlerMess_Max Then

                ' Ticks 18 to 39 check on every tick, so the response to an "e" drops from the 500
                ' ms spacing of ticks 5, 10 and 15 to 100 ms.
                If get_switch = "e" Then

                    Call Move_M()

                    Call EndTimer()

                    logger.InfoFormat("ZaehlerMess: {0}", ZaehlerMess)

                    Exit Sub

                End If

            ElseIf ZaehlerMess = ZaehlerMess_Max Then

                ' At tick 40 the switch state is forced to "e", so UniMos_GetSwitch reports "e"
                ' and Move_M runs even without a matching frame.
                get_switch = "e"

                Call Move_M()

                ' Events still delivered after this see ZaehlerMess above 40 and match no branch.
                Call EndTimer()

                logger.InfoFormat("ZaehlerMess: {0}", ZaehlerMess)

            End If

        Catch ex As Exception

        End Try


    End Sub

    ''' <summary>
    ''' Stops the timer, sends the Messkrafthalten frame, then Pump_off twice with 100 ms pauses,
    ''' and only then sets get_mess to "a". UniMos_GetMess therefore returns only after these frames
    ''' were written. It runs on the timer thread when reached from Timer_Mess_Elapsed.
    ''' </summary>
    Public Sub Move_M()

        Try

            Call EndTimer()

            Call Messkrafthalten()
            System.Threading.Thread.Sleep(100)

            Call Pump_off()
            System.Threading.Thread.Sleep(100)
            Call Pump_off()


            get_mess = "a"

            ' Resets lastcall, so the next UniMosMove* wrapper call sends its command.
            lastcall = 0

            logger.InfoFormat("get_mess: {0}", get_mess)

            logger.Debug("Funktion Move_M() ausgeführt")

        Catch ex As Exception


        End Try


    End Sub

    ''' <summary>
    ''' A fixed 6-byte frame with the same 2 … 13 framing as the other single commands; a write
    ''' error is dropped silently.
    ''' </summary>
    Public Sub Messkrafthalten()

        Try

            'Messkraft halten
            Dim sendcom(5) As Byte
            sendcom(0) = 2 ' STX (Start of Text)
            sendcom(1) = 54
            sendcom(2) = 48
            sendcom(3) = 109
            sendcom(4) = 30
            sendcom(5) = 13 'End

            UniMosPort1.BaseStream.Write(sendcom, 0, sendcom.Length)

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Setting Enabled to False stops further Elapsed events; a handler call already running on
    ''' another thread is not interrupted.
    ''' </summary>
    Public Sub EndTimer()

        Try

            Timer_Mess.Enabled = False

        Catch ex As Exception

        End Try

    End Sub

    Public Sub Stopp()

        Try

            ' Reset before writing, so even if the write throws, the next manual move request
            ' through the wrappers is sent.
            lastcall = 0

            Dim sendcom(5) As Byte 'Byte Sender

            sendcom(0) = 2 'STX (Start of Text)
            sendcom(1) = 54
            sendcom(2) = 50
            sendcom(3) = 115
            sendcom(4) = 22
            sendcom(5) = 13 ' End

            UniMosPort1.BaseStream.Write(sendcom, 0, sendcom.Length)

        Catch ex As Exception

        End Try

    End Sub


    ''' <summary>
    ''' Sends one fixed frame; get_pump changes only when a pump-state frame is received.
    ''' </summary>
    Public Sub Pump_on()

        Try

            'Pumpe an

            Dim sendcom(5) As Byte 'Byte Sender

            sendcom(0) = 2 'STX (Start of Text)
            sendcom(1) = 54
            sendcom(2) = 48
            sendcom(3) = 80
            sendcom(4) = 59
            sendcom(5) = 13 ' End

            UniMosPort1.BaseStream.Write(sendcom, 0, sendcom.Length)

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Called by UniMosOpen, Suche, UniMosClose and Move_M as well as UniMosPump_off; its write
    ''' errors are dropped silently.
    ''' </summary>
    Public Sub Pump_off()

        Try

            'Pumpe aus

            Dim sendcom(5) As Byte 'Byte Sender

            sendcom(0) = 2 'STX (Start of Text)
            sendcom(1) = 54
            sendcom(2) = 48
            sendcom(3) = 112
            sendcom(4) = 27
            sendcom(5) = 13 ' End


            UniMosPort1.BaseStream.Write(sendcom, 0, sendcom.Length)

        Catch ex As Exception

        End Try


    End Sub

    ''' <summary>
    ''' vh has no declared type, so it is an Object compared late-bound with the limits. Each 5-unit
    ''' band picks one fixed frame labelled with the band's upper bound, and anything above 95 gets
    ''' the 10-byte +100 frame. Example: vh = 33 fails the ≤20, 25 and 30 tests and lands in 30 &lt;
    ''' 33 ≤ 35, the +35 frame; zero and negative values fall into the first band.
    ''' </summary>
    Public Sub MoveUp_G(vh)

        Try

            ' Cleared before sending, so later reads reflect only frames after this command;
            ' lastcall is left unchanged.
            get_switch = "" 'löschen bzw. reset Empfangsstring

            get_mess = ""

            If vh <= 20 Then
                '+20

                Dim sendcom(8) As Byte 'Byte Sender

                sendcom(0) = 2 'STX (Start of Text)
                sendcom(1) = 57
                sendcom(2) = 48
                sendcom(3) = 71
                sendcom(4) = 43
                sendcom(5) = 50
                sendcom(6) = 48
                sendcom(7) = 180
                sendcom(8) = 13 ' End

                UniMosPort1.BaseStream.Write(sendcom, 0, sendcom.Length)

            ElseIf (vh > 20 And vh <= 25) Then
                '+25

                Dim sendcom(8) As Byte 'Byte Sender

                sendcom(0) = 2 'STX (Start of Text)
                sendcom(1) = 57
                sendcom(2) = 48
                sendcom(3) = 71
                sendcom(4) = 43
                sendcom(5) = 50
                sendcom(6) = 53
                sendcom(7) = 175
                sendcom(8) = 13 ' End

                UniMosPort1.BaseStream.Write(sendcom, 0, sendcom.Length)

            ElseIf (vh > 25 And vh <= 30) Then
                '+30

                Dim sendcom(8) As Byte 'Byte Sender

                sendcom(0) = 2 'STX (Start of Text)
                sendcom(1) = 57
                sendcom(2) = 48
                sendcom(3) = 71
                sendcom(4) = 43
                sendcom(5) = 51
                sendcom(6) = 48
                sendcom(7) = 179
                sendcom(8) = 13 ' End

                UniMosPort1.BaseStream.Write(sendcom, 0, sendcom.Length)


            ElseIf (vh > 30 And vh <= 35) Then
                '+35

                Dim sendcom(8) As Byte 'Byte Sender

                sendcom(0) = 2 'STX (Start of Text)
                sendcom(1) = 57
                sendcom(2) = 48
                sendcom(3) = 71
                sendcom(4) = 43
                sendcom(5) = 51
                sendcom(6) = 53
                sendcom(7) = 174
                sendcom(8) = 13 ' End

                UniMosPort1.BaseStream.Write(sendcom, 0, sendcom.Length)


            ElseIf (vh > 35 And vh <= 40) Then
                '+40

                Dim sendcom(8) As Byte 'Byte Sender

                sendcom(0) = 2 'STX (Start of Text)
                sendcom(1) = 57
                sendcom(2) = 48
                sendcom(3) = 71
                sendcom(4) = 43
                sendcom(5) = 52
                sendcom(6) = 48
                sendcom(7) = 178
                sendcom(8) = 13 ' End

                UniMosPort1.BaseStream.Write(sendcom, 0, sendcom.Length)

            ElseIf (vh > 40 And vh <= 45) Then
                '+45

                Dim sendcom(8) As Byte 'Byte Sender

                sendcom(0) = 2 'STX (Start of Text)
                sendcom(1) = 57
                sendcom(2) = 48
                sendcom(3) = 71
                sendcom(4) = 43
                sendcom(5) = 52
                sendcom(6) = 53
                sendcom(7) = 173
                sendcom(8) = 13 ' End

                UniMosPort1.BaseStream.Write(sendcom, 0, sendcom.Length)


            ElseIf (vh > 45 And vh <= 50) Then
                '+50

                Dim sendcom(8) As Byte 'Byte Sender

                sendcom(0) = 2 'STX (Start of Text)
                sendcom(1) = 57
                sendcom(2) = 48
                sendcom(3) = 71
                sendcom(4) = 43
                sendcom(5) = 53
                sendcom(6) = 48
                sendcom(7) = 177
                sendcom(8) = 13 ' End

                UniMosPort1.BaseStream.Write(sendcom, 0, sendcom.Length)

            ElseIf (vh > 50 And vh <= 55) Then
                '+55

                Dim sendcom(8) As Byte 'Byte Sender

                sendcom(0) = 2 'STX (Start of Text)
                sendcom(1) = 57
                sendcom(2) = 48
                sendcom(3) = 71
                sendcom(4) = 43
                sendcom(5) = 53
                sendcom(6) = 53
                sendcom(7) = 172
                sendcom(8) = 13 ' End

                UniMosPort1.BaseStream.Write(sendcom, 0, sendcom.Length)

            ElseIf (vh > 55 And vh <= 60) Then
                '+60

                Dim sendcom(8) As Byte 'Byte Sender

                sendcom(0) = 2 'STX (Start of Text)
                sendcom(1) = 57
                sendcom(2) = 48
                sendcom(3) = 71
                sendcom(4) = 43
                sendcom(5) = 54
                sendcom(6) = 48
                sendcom(7) = 176
                sendcom(8) = 13 ' End

                UniMosPort1.BaseStream.Write(sendcom, 0, sendcom.Length)

            ElseIf (vh > 60 And vh <= 65) Then
                '+65

                Dim sendcom(8) As Byte 'Byte Sender

                sendcom(0) = 2 'STX (Start of Text)
                sendcom(1) = 57
                sendcom(2) = 48
                sendcom(3) = 71
                sendcom(4) = 43
                sendcom(5) = 54
                sendcom(6) = 53
                sendcom(7) = 171
                sendcom(8) = 13 ' End

                UniMosPort1.BaseStream.Write(sendcom, 0, sendcom.Length)

            ElseIf (vh > 65 And vh <= 70) Then
                '+70

                Dim sendcom(8) As Byte 'Byte Sender

                sendcom(0) = 2 'STX (Start of Text)
                sendcom(1) = 57
                sendcom(2) = 48
                sendcom(3) = 71
                sendcom(4) = 43
                sendcom(5) = 55
                sendcom(6) = 48
                sendcom(7) = 175
                sendcom(8) = 13 ' End

                UniMosPort1.BaseStream.Write(sendcom, 0, sendcom.Length)

            ElseIf (vh > 70 And vh <= 75) Then
                '+75

                Dim sendcom(8) As Byte 'Byte Sender

                sendcom(0) = 2 'STX (Start of Text)
                sendcom(1) = 57
                sendcom(2) = 48
                sendcom(3) = 71
                sendcom(4) = 43
                sendcom(5) = 55
                sendcom(6) = 53
                sendcom(7) = 170
                sendcom(8) = 13 ' End

                UniMosPort1.BaseStream.Write(sendcom, 0, sendcom.Length)

            ElseIf (vh > 75 And vh <= 80) Then
                '+80

                Dim sendcom(8) As Byte 'Byte Sender

                sendcom(0) = 2 'STX (Start of Text)
                sendcom(1) = 57
                sendcom(2) = 48
                sendcom(3) = 71
                sendcom(4) = 43
                sendcom(5) = 56
                sendcom(6) = 48
                sendcom(7) = 174
                sendcom(8) = 13 ' End

                UniMosPort1.BaseStream.Write(sendcom, 0, sendcom.Length)


            ElseIf (vh > 80 And vh <= 85) Then
                '+85

                Dim sendcom(8) As Byte 'Byte Sender

                sendcom(0) = 2 'STX (Start of Text)
                sendcom(1) = 57
                sendcom(2) = 48
                sendcom(3) = 71
                sendcom(4) = 43
                sendcom(5) = 56
                sendcom(6) = 53
                sendcom(7) = 169
                sendcom(8) = 13 ' End

                UniMosPort1.BaseStream.Write(sendcom, 0, sendcom.Length)


            ElseIf (vh > 85 And vh <= 90) Then
                '+90

                Dim sendcom(8) As Byte 'Byte Sender

                sendcom(0) = 2 'STX (Start of Text)
                sendcom(1) = 57
                sendcom(2) = 48
                sendcom(3) = 71
                sendcom(4) = 43
                sendcom(5) = 57
                sendcom(6) = 48
                sendcom(7) = 173
                sendcom(8) = 13 ' End

                UniMosPort1.BaseStream.Write(sendcom, 0, sendcom.Length)

            ElseIf (vh > 90 And vh <= 95) Then
                '+95

                Dim sendcom(8) As Byte 'Byte Sender

                sendcom(0) = 2 'STX (Start of Text)
                sendcom(1) = 57
                sendcom(2) = 48
                sendcom(3) = 71
                sendcom(4) = 43
                sendcom(5) = 57
                sendcom(6) = 53
                sendcom(7) = 168
                sendcom(8) = 13 ' End

                UniMosPort1.BaseStream.Write(sendcom, 0, sendcom.Length)

            ElseIf (vh > 95) Then
                '+100

                Dim sendcom(9) As Byte 'Byte Sender

                ' The +100 frame is one byte longer than the others, so its array has upper bound
                ' 9.
                sendcom(0) = 2 'STX (Start of Text)
                sendcom(1) = 58
                sendcom(2) = 48
                sendcom(3) = 71
                sendcom(4) = 43
                sendcom(5) = 49
                sendcom(6) = 48
                sendcom(7) = 48
                sendcom(8) = 132
                sendcom(9) = 13 ' End

                UniMosPort1.BaseStream.Write(sendcom, 0, sendcom.Length)

            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Mirror of MoveUp_G for vr, with the same bands rounded up to each band's upper bound.
    ''' Example: vr = 47 selects the -50 frame, and anything above 95 selects the 10-byte -100
    ''' frame.
    ''' </summary>
    Public Sub MoveDown_G(vr)

        Try

            get_switch = "" 'löschen bzw. reset Empfangsstring

            get_mess = ""

            If vr <= 20 Then
                '-20

                Dim sendcom(8) As Byte 'Byte Sender

                sendcom(0) = 2 'STX (Start of Text)
                sendcom(1) = 57
                sendcom(2) = 48
                sendcom(3) = 71
                sendcom(4) = 45
                sendcom(5) = 50
                sendcom(6) = 48
                sendcom(7) = 178
                sendcom(8) = 13 ' End

                UniMosPort1.BaseStream.Write(sendcom, 0, sendcom.Length)


            ElseIf (vr > 20 And vr <= 25) Then
                '-25

                Dim sendcom(8) As Byte 'Byte Sender

                sendcom(0) = 2 'STX (Start of Text)
                sendcom(1) = 57
                sendcom(2) = 48
                sendcom(3) = 71
                sendcom(4) = 45
                sendcom(5) = 50
                sendcom(6) = 53
                sendcom(7) = 173
                sendcom(8) = 13 ' End

                UniMosPort1.BaseStream.Write(sendcom, 0, sendcom.Length)

            ElseIf (vr > 25 And vr <= 30) Then
                '-30

                Dim sendcom(8) As Byte 'Byte Sender

                sendcom(0) = 2 'STX (Start of Text)
                sendcom(1) = 57
                sendcom(2) = 48
                sendcom(3) = 71
                sendcom(4) = 45
                sendcom(5) = 51
                sendcom(6) = 48
                sendcom(7) = 177
                sendcom(8) = 13 ' End

                UniMosPort1.BaseStream.Write(sendcom, 0, sendcom.Length)


            ElseIf (vr > 30 And vr <= 35) Then
                '-35

                Dim sendcom(8) As Byte 'Byte Sender

                sendcom(0) = 2 'STX (Start of Text)
                sendcom(1) = 57
                sendcom(2) = 48
                sendcom(3) = 71
                sendcom(4) = 45
                sendcom(5) = 51
                sendcom(6) = 53
                sendcom(7) = 172
                sendcom(8) = 13 ' End

                UniMosPort1.BaseStream.Write(sendcom, 0, sendcom.Length)


            ElseIf (vr > 35 And vr <= 40) Then
                '-40

                Dim sendcom(8) As Byte 'Byte Sender

                sendcom(0) = 2 'STX (Start of Text)
                sendcom(1) = 57
                sendcom(2) = 48
                sendcom(3) = 71
                sendcom(4) = 45
                sendcom(5) = 52
                sendcom(6) = 48
                sendcom(7) = 176
                sendcom(8) = 13 ' End

                UniMosPort1.BaseStream.Write(sendcom, 0, sendcom.Length)

            ElseIf (vr > 40 And vr <= 45) Then
                '-45

                Dim sendcom(8) As Byte 'Byte Sender

                sendcom(0) = 2 'STX (Start of Text)
                sendcom(1) = 57
                sendcom(2) = 48
                sendcom(3) = 71
                sendcom(4) = 45
                sendcom(5) = 52
                sendcom(6) = 53
                sendcom(7) = 171
                sendcom(8) = 13 ' End

                UniMosPort1.BaseStream.Write(sendcom, 0, sendcom.Length)

            ElseIf (vr > 45 And vr <= 50) Then
                '-50

                Dim sendcom(8) As Byte 'Byte Sender

                sendcom(0) = 2 'STX (Start of Text)
                sendcom(1) = 57
                sendcom(2) = 48
                sendcom(3) = 71
                sendcom(4) = 45
                sendcom(5) = 53
                sendcom(6) = 48
                sendcom(7) = 175
                sendcom(8) = 13 ' End

                UniMosPort1.BaseStream.Write(sendcom, 0, sendcom.Length)


            ElseIf (vr > 50 And vr <= 55) Then
                '-55

                Dim sendcom(8) As Byte 'Byte Sender

                sendcom(0) = 2 'STX (Start of Text)
                sendcom(1) = 57
                sendcom(2) = 48
                sendcom(3) = 71
                sendcom(4) = 45
                sendcom(5) = 53
                sendcom(6) = 53
                sendcom(7) = 170
                sendcom(8) = 13 ' End

                UniMosPort1.BaseStream.Write(sendcom, 0, sendcom.Length)

            ElseIf (vr > 55 And vr <= 60) Then
                '-60

                Dim sendcom(8) As Byte 'Byte Sender

                sendcom(0) = 2 'STX (Start of Text)
                sendcom(1) = 57
                sendcom(2) = 48
                sendcom(3) = 71
                sendcom(4) = 45
                sendcom(5) = 54
                sendcom(6) = 48
                sendcom(7) = 174
                sendcom(8) = 13 ' End

                UniMosPort1.BaseStream.Write(sendcom, 0, sendcom.Length)


            ElseIf (vr > 60 And vr <= 65) Then
                '-65

                Dim sendcom(8) As Byte 'Byte Sender

                sendcom(0) = 2 'STX (Start of Text)
                sendcom(1) = 57
                sendcom(2) = 48
                sendcom(3) = 71
                sendcom(4) = 45
                sendcom(5) = 54
                sendcom(6) = 53
                sendcom(7) = 169
                sendcom(8) = 13 ' End

                UniMosPort1.BaseStream.Write(sendcom, 0, sendcom.Length)

            ElseIf (vr > 65 And vr <= 70) Then
                '-70

                Dim sendcom(8) As Byte 'Byte Sender

                sendcom(0) = 2 'STX (Start of Text)
                sendcom(1) = 57
                sendcom(2) = 48
                sendcom(3) = 71
                sendcom(4) = 45
                sendcom(5) = 55
                sendcom(6) = 48
                sendcom(7) = 173
                sendcom(8) = 13 ' End

                UniMosPort1.BaseStream.Write(sendcom, 0, sendcom.Length)

            ElseIf (vr > 70 And vr <= 75) Then
                '-75

                Dim sendcom(8) As Byte 'Byte Sender

                sendcom(0) = 2 'STX (Start of Text)
                sendcom(1) = 57
                sendcom(2) = 48
                sendcom(3) = 71
                sendcom(4) = 45
                sendcom(5) = 55
                sendcom(6) = 53
                sendcom(7) = 168
                sendcom(8) = 13 ' End

                UniMosPort1.BaseStream.Write(sendcom, 0, sendcom.Length)


            ElseIf (vr > 75 And vr <= 80) Then
                '-80

                Dim sendcom(8) As Byte 'Byte Sender

                sendcom(0) = 2 'STX (Start of Text)
                sendcom(1) = 57
                sendcom(2) = 48
                sendcom(3) = 71
                sendcom(4) = 45
                sendcom(5) = 56
                sendcom(6) = 48
                sendcom(7) = 172
                sendcom(8) = 13 ' End

                UniMosPort1.BaseStream.Write(sendcom, 0, sendcom.Length)


            ElseIf (vr > 80 And vr <= 85) Then
                '-85

                Dim sendcom(8) As Byte 'Byte Sender

                sendcom(0) = 2 'STX (Start of Text)
                sendcom(1) = 57
                sendcom(2) = 48
                sendcom(3) = 71
                sendcom(4) = 45
                sendcom(5) = 56
                sendcom(6) = 53
                sendcom(7) = 167
                sendcom(8) = 13 ' End

                UniMosPort1.BaseStream.Write(sendcom, 0, sendcom.Length)

            ElseIf (vr > 85 And vr <= 90) Then
                '-90

                Dim sendcom(8) As Byte 'Byte Sender

                sendcom(0) = 2 'STX (Start of Text)
                sendcom(1) = 57
                sendcom(2) = 48
                sendcom(3) = 71
                sendcom(4) = 45
                sendcom(5) = 57
                sendcom(6) = 48
                sendcom(7) = 171
                sendcom(8) = 13 ' End

                UniMosPort1.BaseStream.Write(sendcom, 0, sendcom.Length)

            ElseIf (vr > 90 And vr <= 95) Then
                '-95

                Dim sendcom(8) As Byte 'Byte Sender

                sendcom(0) = 2 'STX (Start of Text)
                sendcom(1) = 57
                sendcom(2) = 48
                sendcom(3) = 71
                sendcom(4) = 45
                sendcom(5) = 57
                sendcom(6) = 53
                sendcom(7) = 166
                sendcom(8) = 13 ' End

                UniMosPort1.BaseStream.Write(sendcom, 0, sendcom.Length)

            ElseIf (vr > 95) Then
                '-100

                Dim sendcom(9) As Byte 'Byte Sender

                sendcom(0) = 2 'STX (Start of Text)
                sendcom(1) = 58
                sendcom(2) = 48
                sendcom(3) = 71
                sendcom(4) = 45
                sendcom(5) = 49
                sendcom(6) = 48
                sendcom(7) = 48
                sendcom(8) = 130
                sendcom(9) = 13 ' End

                UniMosPort1.BaseStream.Write(sendcom, 0, sendcom.Length)

            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Writes a single fixed 8-byte frame; it neither sets lastcall nor clears the flags.
    ''' </summary>
    Public Sub Move_D()

        Try

            'Fahren Index Dauerfahren
            Dim sendcom(7) As Byte 'Byte Sender

            sendcom(0) = 2 'STX (Start of Text)
            sendcom(1) = 56
            sendcom(2) = 48
            sendcom(3) = 68
            sendcom(4) = 51
            sendcom(5) = 53
            sendcom(6) = 221
            sendcom(7) = 13 ' End

            UniMosPort1.BaseStream.Write(sendcom, 0, sendcom.Length)

        Catch ex As Exception

        End Try


    End Sub

    ''' <summary>
    ''' Only sends the frame. The end of calibration is signalled when UniMosPort1_DataReceived sets
    ''' get_cal to "cal_end" on a matching frame.
    ''' </summary>
    Public Sub Cal()

        Try

            'Nullpunktbestimmen Kalibrierung

            Dim sendcom(5) As Byte 'Byte Sender

            sendcom(0) = 2 'STX (Start of Text)
            sendcom(1) = 54
            sendcom(2) = 48
            sendcom(3) = 75
            sendcom(4) = 64
            sendcom(5) = 13 ' End

            UniMosPort1.BaseStream.Write(sendcom, 0, sendcom.Length)

        Catch ex As Exception

        End Try


    End Sub

    ''' <summary>
    ''' Sends a fixed 7-byte query. Any pump-state frame received afterwards sets get_pump and
    ''' pump_exist in UniMosPort1_DataReceived.
    ''' </summary>
    Public Sub State_pump()

        Try

            'Status Pumpe
            'Abfrage

            Dim sendcom(6) As Byte 'Byte Sender

            sendcom(0) = 2 'STX (Start of Text)
            sendcom(1) = 55
            sendcom(2) = 48
            sendcom(3) = 36
            sendcom(4) = 80
            sendcom(5) = 22
            sendcom(6) = 13 ' End

            UniMosPort1.BaseStream.Write(sendcom, 0, sendcom.Length)

        Catch ex As Exception

        End Try


    End Sub

    ''' <summary>
    ''' Runs on a SerialPort event thread. It reads bytes one at a time and builds the frame text in
    ''' inByte. On each 13 it parses the finished frame into Wert1 to Wert7 and updates get_switch,
    ''' get_pump, pump_exist, get_cal and move. These fields are shared with the caller's thread and
    ''' the timer thread without locking.
    ''' </summary>
    Public Sub UniMosPort1_DataReceived(ByVal sender As Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs) Handles UniMosPort1.DataReceived

        ' The count is taken once on entry; the loop can still read more bytes than this because
        ' it sets i back after switch frames.
        Dim n_bytes As Integer = UniMosPort1.BytesToRead 'Zeichen vorhanden?

        Try

            For i As Integer = 0 To n_bytes - 1 'Anzahl von Zeichen aus Empfangsbuffer lesen

                ' ReadByte waits for a byte without a timeout, so only bytes that are there are
                ' read, also after the loop below restarts i.
                If UniMosPort1.BytesToRead = 0 Then Exit For

                ' ReadByte returns an Integer from 0 to 255; storing it in the String field turns
                ' 13 into "13".
                returnvalue = UniMosPort1.ReadByte

                ' Every byte, the first one included, gets a leading space, so the first piece
                ' after Split is empty and the frame's first byte is Werte(1).
                inByte = inByte & " " & returnvalue 'Ablegen der Ergebnisse

                ' Only the byte value 13 ends a frame; neither the position nor the starting byte
                ' is checked at this point.
                If returnvalue = "13" Then

                    Empfang1 = inByte
                    inByte = ""

                End If

                ' A frame is parsed once, when its end arrives, so that the bytes of the next frame
                ' do not set a state again that was cleared since (DelSwitch).
                If returnvalue <> "13" Then Continue For

                ' Example: " 2 10 20 36 101 74 13" splits into 8 pieces: "", "2", "10", "20",
                ' "36", "101", "74", "13".
                Dim Werte() As String = Empfang1.Split(" ")

                ' A piece shorter than a frame, such as the tail of a frame when the port opens
                ' mid-frame, is skipped, so that the bytes after it are still read.
                If Werte.Length < 7 Then Continue For

                ' Werte(0) is the empty piece before the first space, so Wert1 is the frame's
                ' first byte. A piece that is not a number makes Convert throw, which ends this
                ' event's loop through the outer Catch.
                Wert1 = Convert.ToInt32(Werte(1))
                Wert2 = Convert.ToInt32(Werte(2))
                Wert3 = Convert.ToInt32(Werte(3))
                Wert4 = Convert.ToInt32(Werte(4))
                Wert5 = Convert.ToInt32(Werte(5))
                Wert6 = Convert.ToInt32(Werte(6))

                ' In a 6-byte frame the sixth byte is the closing 13 and Werte(7) does not exist,
                ' so Wert7 keeps its earlier value. The calibration test below also needs Wert6 =
                ' 101, so it cannot match such a frame.
                If Wert6 <> 13 Then
                    Wert7 = Convert.ToInt32(Werte(7))
                End If

                ' The check value is 256 minus the sum of Wert1 to Wert5 plus 13, or 512 minus it
                ' when the sum exceeds 256. Example: 2+10+20+36+101+13 = 182, so Pruefsumme1 = 74;
                ' a sum of 300 gives 212. A sum above 512 gives a negative value, which no byte
                ' can equal.
                Summe1 = Wert1 + Wert2 + Wert3 + Wert4 + Wert5 + 13

                If Summe1 > 256 Then
                    Pruefsumme1 = 512 - (Wert1 + Wert2 + Wert3 + Wert4 + Wert5 + 13)
                ElseIf Summe1 <= 256 Then
                    Pruefsumme1 = 256 - (Wert1 + Wert2 + Wert3 + Wert4 + Wert5 + 13)
                End If

                ' With the example frame, Wert4 is 36, Wert5 is 101 and Wert6 (74) equals
                ' Pruefsumme1, so get_switch becomes "e". Timer_Mess_Elapsed waits for exactly
                ' this value.
                If Wert4 = 36 And Wert5 = 101 And Pruefsumme1 = Wert6 Then 'Spannung da
                    get_switch = "e"
                    logger.InfoFormat("Switch: {0}", get_switch)
                ElseIf Wert4 = 36 And Wert5 = 69 And Pruefsumme1 = Wert6 Then 'spannung weg
                    get_switch = "E"
                    logger.InfoFormat("Switch: {0}", get_switch)
                End If

                ' Computed the same way as Summe1, for the pump tests below.
                Summe2 = Wert1 + Wert2 + Wert3 + Wert4 + Wert5 + 13

                If Summe2 > 256 Then
                    Pruefsumme2 = 512 - (Wert1 + Wert2 + Wert3 + Wert4 + Wert5 + 13)
                ElseIf Summe2 <= 256 Then
                    Pruefsumme2 = 256 - (Wert1 + Wert2 + Wert3 + Wert4 + Wert5 + 13)
                End If

                ' Either pump answer sets pump_exist, which is what UniMosOpen and Suche wait for
                ' before accepting a port.
                If Wert4 = 36 And Wert5 = 80 And Pruefsumme2 = Wert6 Then 'Pumpe ein
                    get_pump = "p_on"
                    pump_exist = True
                ElseIf Wert4 = 36 And Wert5 = 112 And Pruefsumme2 = Wert6 Then 'Pumpe aus
                    get_pump = "p_off"
                    pump_exist = True
                End If

                'nur für Kalibrierung
                Summe3 = Wert1 + Wert2 + Wert3 + Wert4 + Wert5 + Wert6 + 13

                ' Summe3 includes Wert6, so here Wert6 is a data byte and Wert7 carries the check
                ' value. Example: fields that sum with 13 to 240 give Pruefsumme3 = 16.
                If Summe3 > 256 Then
                    Pruefsumme3 = 512 - (Wert1 + Wert2 + Wert3 + Wert4 + Wert5 + Wert6 + 13)
                ElseIf Summe3 <= 256 Then
                    Pruefsumme3 = 256 - (Wert1 + Wert2 + Wert3 + Wert4 + Wert5 + Wert6 + 13)
                End If

                If Wert4 = 36 And Wert5 = 75 And Wert6 = 101 And Pruefsumme3 = Wert7 Then 'Kalibrier
                    get_cal = "cal_end"
                End If

                ' move is set from the fourth and fifth values without a check-value test, and
                ' every parsed frame overwrites it.
                If Wert4 = 36 And (Wert5 = 109 Or Wert5 = 114 Or Wert5 = 82 Or Wert5 = 104 Or Wert5 = 72) Then
                    move = True
                Else
                    move = False
                End If

                ' Setting i to 0 restarts the For count, letting the loop read beyond the n_bytes
                ' counted on entry. get_switch stays "e" or "E" until DelSwitch, so every frame
                ' parsed while it is set restarts the count. The BytesToRead test at the top ends
                ' the loop once the buffer is empty.
                If get_switch = "E" Then
                    i = 0
                End If

                If get_switch = "e" Then
                    i = 0
                End If

            Next

        Catch

        End Try

    End Sub

    ''' <summary>
    ''' Spins without a pause until get_switch is "E", "e" or empty, then returns it; this module
    ''' assigns get_switch only those three values. "0" comes only from the Catch.
    ''' </summary>
    Public Function UniMos_GetSwitch() As String

        Try

            Do Until get_switch = "E" Or get_switch = "e" Or get_switch = ""

            Loop

            Return get_switch

        Catch

            Return "0"

        End Try

    End Function

    ''' <summary>
    ''' Blocks the calling thread in a loop with no pause and no timeout until get_mess is "a". In
    ''' this module only Move_M sets that value, so the call returns only after a Move_A run or a
    ''' UniMosMove_M call has reached Move_M.
    ''' </summary>
    Public Function UniMos_GetMess() As String

        Try

            Do Until get_mess = "a"

            Loop

            Return get_mess

        Catch

            Return "0"

        End Try

    End Function

    ''' <summary>
    ''' Returns without waiting: empty until a pump-state frame has been parsed after UniMosOpen,
    ''' then "p_on" or "p_off".
    ''' </summary>
    Public Function UniMos_GetPump() As String

        Try

            Return get_pump

        Catch

            Return "0"

        End Try

    End Function

End Module
