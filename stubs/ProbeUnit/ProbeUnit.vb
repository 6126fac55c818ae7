' Stand-in for the probing unit (motorised measuring probe with vacuum pump) that the library drives.
' It is not the device: it opens a pseudo-terminal, links its slave end as COM<n> in the current
' directory and answers the library's frames from its own state, so that the library runs for real.
' Frames: 2 (STX), 48 + frame length, address, command bytes, checksum (sum of all bytes a multiple
' of 256), 13.
Public Class ProbeUnit
    Implements IDisposable

    Private Declare Function posix_openpt Lib "libc" (ByVal flags As Integer) As Integer
    Private Declare Function grantpt Lib "libc" (ByVal fd As Integer) As Integer
    Private Declare Function unlockpt Lib "libc" (ByVal fd As Integer) As Integer
    Private Declare Function ptsname Lib "libc" (ByVal fd As Integer) As IntPtr
    Private Declare Function open Lib "libc" (<MarshalAs(UnmanagedType.LPStr)> ByVal path As String, ByVal flags As Integer) As Integer
    Private Declare Function tcgetattr Lib "libc" (ByVal fd As Integer, ByVal termios As Byte()) As Integer
    Private Declare Sub cfmakeraw Lib "libc" (ByVal termios As Byte())
    Private Declare Function tcsetattr Lib "libc" (ByVal fd As Integer, ByVal action As Integer, ByVal termios As Byte()) As Integer
    Private Declare Function poll Lib "libc" (ByRef fds As PollFd, ByVal nfds As UInteger, ByVal timeout As Integer) As Integer
    Private Declare Function read Lib "libc" (ByVal fd As Integer, ByVal buffer As Byte(), ByVal count As IntPtr) As IntPtr
    Private Declare Function write Lib "libc" (ByVal fd As Integer, ByVal buffer As Byte(), ByVal count As IntPtr) As IntPtr
    Private Declare Function close Lib "libc" (ByVal fd As Integer) As Integer

    Private Structure PollFd
        Public fd As Integer
        Public events As Short
        Public revents As Short
    End Structure

    Private Const O_RDWR = 2
    Private Const O_NOCTTY = &H100
    Private Const POLLIN As Short = 1

    Private ReadOnly master As Integer
    Private ReadOnly slave As Integer
    Private ReadOnly link As String
    Private ReadOnly contactDelay As Integer
    Private ReadOnly received As New List(Of String)
    Private ReadOnly writeLock As New Object
    Private running As Boolean = True
    Private ReadOnly reader As Thread
    Private ReadOnly stateTimer As Timer
    Private ReadOnly state As New Object
    Private pumpOn As Boolean
    Private touching As Boolean
    Private contactPending As Boolean
    Private generation As Integer

    ''' <summary>
    ''' Links a new pseudo-terminal as COM<paramref name="comNumber"/>. With a contact delay of 0 or
    ''' less the probe never touches a surface.
    ''' </summary>
    Public Sub New(ByVal comNumber As Integer, Optional ByVal contactDelayMs As Integer = 300)
        contactDelay = contactDelayMs
        master = posix_openpt(O_RDWR Or O_NOCTTY)
        If master < 0 OrElse grantpt(master) <> 0 OrElse unlockpt(master) <> 0 Then
            Throw New IO.IOException("no pseudo-terminal")
        End If
        Dim slavePath = Marshal.PtrToStringAnsi(ptsname(master))
        ' Kept open so that the master side gets no EIO while the library has the port closed.
        slave = open(slavePath, O_RDWR Or O_NOCTTY)
        Dim termios(255) As Byte
        tcgetattr(slave, termios)
        cfmakeraw(termios)
        tcsetattr(slave, 0, termios)
        link = "COM" & comNumber
        IO.File.Delete(link)
        IO.File.CreateSymbolicLink(link, slavePath)
        Console.WriteLine("{0} -> {1}", link, slavePath)
        reader = New Thread(AddressOf ReadLoop) With {.IsBackground = True}
        reader.Start()
        ' Unasked, the unit reports its pump state every second.
        stateTimer = New Timer(Sub(s) Answer(If(pumpOn, "$P", "$p")), Nothing, 1000, 1000)
    End Sub

    ''' <summary>The commands received so far, decoded as text, e.g. "H", "G+35", "D35", "s".</summary>
    Public Function Commands() As List(Of String)
        SyncLock received
            Return New List(Of String)(received)
        End SyncLock
    End Function

    ''' <summary>Writes raw bytes to the library, as the unit would.</summary>
    Public Sub Send(ByVal bytes As Byte())
        SyncLock writeLock
            If running Then write(master, bytes, CType(bytes.Length, IntPtr))
        End SyncLock
    End Sub

    ''' <summary>Sends a frame with address 48 and a valid checksum.</summary>
    Public Sub Answer(ByVal command As String)
        Dim frame As New List(Of Byte) From {2, CByte(48 + command.Length + 5), 48}
        frame.AddRange(Text.Encoding.ASCII.GetBytes(command))
        Dim sum = frame.Sum(Function(b) CInt(b)) + 13
        frame.Add(CByte((256 - sum Mod 256) Mod 256))
        frame.Add(13)
        Console.WriteLine("  answer {0}", command)
        Send(frame.ToArray())
    End Sub

    Private Sub ReadLoop()
        Dim buffer(255) As Byte
        Dim frame As New List(Of Byte)
        Dim fds As New PollFd With {.fd = master, .events = POLLIN}
        While running
            fds.revents = 0
            If poll(fds, 1, 100) <= 0 Then Continue While
            Dim count = CInt(read(master, buffer, CType(buffer.Length, IntPtr)))
            If count <= 0 Then
                Thread.Sleep(100)
                Continue While
            End If
            For i = 0 To count - 1
                If frame.Count = 0 AndAlso buffer(i) <> 2 Then Continue For
                frame.Add(buffer(i))
                If frame.Count < 2 Then Continue For
                Dim length = frame(1) - 48
                If length < 6 Then
                    frame.Clear()
                ElseIf frame.Count = length Then
                    ' A frame with a wrong length or checksum is ignored.
                    If frame(length - 1) = 13 AndAlso frame.Sum(Function(x) CInt(x)) Mod 256 = 0 Then
                        Handle(Text.Encoding.ASCII.GetString(frame.ToArray(), 3, length - 5))
                    End If
                    frame.Clear()
                End If
            Next
        End While
    End Sub

    Private Sub Handle(ByVal command As String)
        Console.WriteLine("received {0}", command)
        SyncLock received
            received.Add(command)
        End SyncLock
        Dim down = command = "R" OrElse command = "r" OrElse command.StartsWith("G-") OrElse command.StartsWith("Fr")
        Dim up = command = "H" OrElse command = "h" OrElse command.StartsWith("G+") OrElse command.StartsWith("Fh")
        Select Case command
            Case "P", "p"
                pumpOn = command = "P"
                Answer("$" & command)
            Case "$P"
                Answer(If(pumpOn, "$P", "$p"))
            Case "H", "h", "R", "r", "m"
                Answer("$" & command)
            Case "K"
                Task.Delay(200).ContinueWith(Sub(t) Answer("$Ke"))
        End Select
        SyncLock state
            If down AndAlso contactDelay > 0 AndAlso Not touching AndAlso Not contactPending Then
                contactPending = True
                Dim current = generation
                Task.Delay(contactDelay).ContinueWith(Sub(t) Touch(current))
            ElseIf up Then
                contactPending = False
                generation += 1
                If touching Then
                    touching = False
                    Answer("$E")
                End If
            End If
        End SyncLock
    End Sub

    Private Sub Touch(ByVal current As Integer)
        SyncLock state
            If current <> generation Then Return
            contactPending = False
            touching = True
            Answer("$e")
        End SyncLock
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        stateTimer.Dispose()
        SyncLock writeLock
            running = False
        End SyncLock
        reader.Join()
        IO.File.Delete(link)
        close(slave)
        close(master)
    End Sub

End Class

Module Program

    ''' <summary>dotnet run --project stubs/ProbeUnit -- N [contact-delay-ms]; Ctrl+C ends it.</summary>
    Sub Main(ByVal args As String())
        Dim done As New ManualResetEvent(False)
        AddHandler Console.CancelKeyPress, Sub(s, e)
                                               e.Cancel = True
                                               done.Set()
                                           End Sub
        Using unit As New ProbeUnit(CInt(args(0)), If(args.Length > 1, CInt(args(1)), 300))
            done.WaitOne()
        End Using
    End Sub

End Module
