' Stand-in for My.Computer.Keyboard.ScrollLock, which Mono's Microsoft.VisualBasic always answers
' False. An X display keeps no Scroll Lock state of its own: the standard X keymap binds the
' Scroll_Lock key to no lock modifier, so its indicator never lights. So this keeps the toggle the
' way Windows does: it flips on every press of the Scroll Lock key on the display (XInput2 raw key
' events, whichever window has the focus), from the moment the object is made. Without a display
' Scroll Lock stays off. The event layouts read here are those of 64-bit Linux.

Imports System.Runtime.InteropServices

Public Class XKeyboard
    Inherits Microsoft.VisualBasic.Devices.Keyboard

    Private Const XI_RawKeyPress As Integer = 13
    Private Const XIAllMasterDevices As Integer = 1
    Private Const XK_Scroll_Lock As Integer = &HFF14

    Private Structure XIEventMask
        Public deviceid As Integer
        Public mask_len As Integer
        Public mask As IntPtr
    End Structure

    Private Declare Function XOpenDisplay Lib "libX11.so.6" (ByVal name As IntPtr) As IntPtr
    Private Declare Function XDefaultRootWindow Lib "libX11.so.6" (ByVal display As IntPtr) As IntPtr
    Private Declare Function XKeysymToKeycode Lib "libX11.so.6" (ByVal display As IntPtr, ByVal keysym As IntPtr) As Byte
    Private Declare Ansi Function XQueryExtension Lib "libX11.so.6" (ByVal display As IntPtr, ByVal name As String, ByRef opcode As Integer, ByRef firstEvent As Integer, ByRef firstError As Integer) As Integer
    Private Declare Function XSync Lib "libX11.so.6" (ByVal display As IntPtr, ByVal discard As Integer) As Integer
    Private Declare Function XPending Lib "libX11.so.6" (ByVal display As IntPtr) As Integer
    Private Declare Function XNextEvent Lib "libX11.so.6" (ByVal display As IntPtr, ByVal xevent As IntPtr) As Integer
    Private Declare Function XGetEventData Lib "libX11.so.6" (ByVal display As IntPtr, ByVal cookie As IntPtr) As Integer
    Private Declare Sub XFreeEventData Lib "libX11.so.6" (ByVal display As IntPtr, ByVal cookie As IntPtr)
    Private Declare Function XIQueryVersion Lib "libXi.so.6" (ByVal display As IntPtr, ByRef major As Integer, ByRef minor As Integer) As Integer
    Private Declare Function XISelectEvents Lib "libXi.so.6" (ByVal display As IntPtr, ByVal window As IntPtr, ByRef masks As XIEventMask, ByVal count As Integer) As Integer

    Private ReadOnly Display As IntPtr
    Private ReadOnly XiOpcode As Integer
    Private ReadOnly ScrollKey As Integer
    Private ReadOnly XEvent As IntPtr = Marshal.AllocHGlobal(192)
    Private Locked As Boolean

    ''' <summary>Starts watching the Scroll Lock key of the display named in DISPLAY.</summary>
    Public Sub New()
        Dim ev, er As Integer, major As Integer = 2, minor As Integer = 2
        Display = XOpenDisplay(IntPtr.Zero)
        If Display = IntPtr.Zero Then Exit Sub
        If XQueryExtension(Display, "XInputExtension", XiOpcode, ev, er) = 0 OrElse XIQueryVersion(Display, major, minor) <> 0 Then
            Display = IntPtr.Zero
            Exit Sub
        End If
        ScrollKey = XKeysymToKeycode(Display, New IntPtr(XK_Scroll_Lock))
        Dim bits(3) As Byte
        bits(XI_RawKeyPress \ 8) = CByte(1 << (XI_RawKeyPress Mod 8))
        Dim pin As GCHandle = GCHandle.Alloc(bits, GCHandleType.Pinned)
        Dim m As New XIEventMask With {.deviceid = XIAllMasterDevices, .mask_len = bits.Length, .mask = pin.AddrOfPinnedObject()}
        XISelectEvents(Display, XDefaultRootWindow(Display), m, 1)
        XSync(Display, 0)
        pin.Free()
    End Sub

    ''' <summary>True while Scroll Lock is on: the key has been pressed an odd number of times.</summary>
    Public Shadows ReadOnly Property ScrollLock As Boolean
        Get
            Do While Display <> IntPtr.Zero AndAlso XPending(Display) > 0
                XNextEvent(Display, XEvent)
                ' A generic event cookie: extension at byte 32, evtype at 36, data at 48; the
                ' XIRawEvent's detail (the key code) at byte 56.
                If XGetEventData(Display, XEvent) <> 0 Then
                    If Marshal.ReadInt32(XEvent, 32) = XiOpcode AndAlso Marshal.ReadInt32(XEvent, 36) = XI_RawKeyPress _
                       AndAlso Marshal.ReadInt32(Marshal.ReadIntPtr(XEvent, 48), 56) = ScrollKey Then
                        Locked = Not Locked
                    End If
                    XFreeEventData(Display, XEvent)
                End If
            Loop
            Return Locked
        End Get
    End Property

End Class
