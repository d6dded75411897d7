Imports System.Drawing

Namespace dortaTor
Public NotInheritable Class CG
    ''' <summary>
    ''' Location and Length give the first UTF-16 unit and the unit count handed to
    ''' CFStringGetCharacters. Each is a CFIndex, 64 bits in a 64-bit process.
    ''' </summary>
    Public Structure CFRange
        Public Location As Long
        Public Length As Long

        Public Sub New(l As Integer, len As Integer)
            Location = l
            Length = len
        End Sub
    End Structure

    ''' <summary>
    ''' The native CGRect: four CGFloats, which are doubles in a 64-bit process. It converts to and
    ''' from the RectangleF that the rest of the program uses.
    ''' </summary>
    Public Structure CGRect
        Public X As Double
        Public Y As Double
        Public Width As Double
        Public Height As Double

        Public Shared Widening Operator CType(ByVal r As RectangleF) As CGRect
            Return New CGRect With {.X = r.X, .Y = r.Y, .Width = r.Width, .Height = r.Height}
        End Operator

        Public Shared Narrowing Operator CType(ByVal r As CGRect) As RectangleF
            Return New RectangleF(r.X, r.Y, r.Width, r.Height)
        End Operator
    End Structure

    ''' <summary>
    ''' The values mirror the native window-list option bits and must not be renumbered. All = 0
    ''' sets no bit.
    ''' </summary>
    <Flags> Public Enum CGWindowListOption
        All = 0
        OnScreenOnly = (1 << 0)
        OnScreenAboveWindow = (1 << 1)
        OnScreenBelowWindow = (1 << 2)
        IncludingWindow = (1 << 3)
        ExcludeDesktopElements = (1 << 4)
    End Enum

    ''' <summary>
    ''' These are local selectors for GetWindowList, not native values. All = 7 is Number Or
    ''' OwnerName Or Bounds.
    ''' </summary>
    <Flags> Public Enum CGWindowSelectors
        Number = &H1
        OwnerName = &H2
        Bounds = &H4
        All = &H7
    End Enum

    ''' <summary>
    ''' The values are passed straight to CFNumber calls and must equal the native type codes.
    ''' </summary>
    Public Enum CFNumberType
        kCFNumberSInt32Type = 3
        kCFNumberFloatType = 12
    End Enum

    ''' <summary>
    ''' Fields whose selector was not requested keep their defaults: ID 0, OwnerName Nothing, Bounds
    ''' empty.
    ''' </summary>
    Public Class CGWindow
        Public ID As UInt32
        Public OwnerName As String
        Public Bounds As RectangleF
    End Class

    ''' <summary>
    ''' Perceptual and Saturation continue the count after RelativeColorimetric, giving 3 and 4.
    ''' Reordering the members changes the values sent to CoreGraphics.
    ''' </summary>
    Public Enum CGColorRenderingIntent
        [Default]

        AbsoluteColorimetric = 1

        RelativeColorimetric = 2

        Perceptual
        Saturation
    End Enum

    ''' <summary>
    ''' Members take the implicit values 0 to 3. Their order must match the native frame status
    ''' codes.
    ''' </summary>
    Public Enum CGDisplayStreamFrameStatus
        kCGDisplayStreamFrameStatusFrameComplete
        kCGDisplayStreamFrameStatusFrameIdle
        kCGDisplayStreamFrameStatusFrameBlank
        kCGDisplayStreamFrameStatusStopped
    End Enum


    ''' <summary>
    ''' Cdecl matches the native callback convention. Any delegate instance handed to native code
    ''' must stay referenced while the stream can call it, or the garbage collector may collect it.
    ''' </summary>
    <System.Runtime.InteropServices.UnmanagedFunctionPointer(System.Runtime.InteropServices.CallingConvention.Cdecl)>
    Public Delegate Sub CGDisplayStreamFrameAvailableHandler(ByVal status As CGDisplayStreamFrameStatus, ByVal displayTime As UInt64, ByVal frameSurface As IntPtr, ByVal updateRef As IntPtr)

    ''' <summary>
    ''' The name and type are CFString handles created by the caller. A non-zero return is a failure
    ''' code.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("/System/Library/Frameworks/IOKit.framework/IOKit")>
    Public Shared Function IOPMAssertionCreateWithName(ByVal assertionType As IntPtr, ByVal assertionLevel As UInt32, ByVal assertionName As IntPtr, ByRef assertionId As UInt32) As Integer
    End Function


    ' General
    <System.Runtime.InteropServices.DllImport("/System/Library/Frameworks/CoreFoundation.framework/CoreFoundation", CharSet:=System.Runtime.InteropServices.CharSet.Unicode)>
    Public Shared Function CFStringCreateWithCharacters(ByVal allocator As IntPtr, ByVal str As String, ByVal count As Integer) As IntPtr
    End Function


    <System.Runtime.InteropServices.DllImport("/System/Library/Frameworks/ApplicationServices.framework/Frameworks/ImageIO.framework/ImageIO")>
    Public Shared Function CGImageDestinationFinalize(ByVal handle As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' The capacity is a size limit in bytes, and 0 lets the data grow as bytes are appended.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("/System/Library/Frameworks/CoreFoundation.framework/CoreFoundation")>
    Public Shared Function CFDataCreateMutable(ByVal allocator As IntPtr, ByVal capacity As UInt32) As IntPtr
    End Function

    <System.Runtime.InteropServices.DllImport("/System/Library/Frameworks/CoreFoundation.framework/CoreFoundation")>
    Public Shared Function CFDataGetLength(ByVal theData As IntPtr) As UInt32
    End Function

    <System.Runtime.InteropServices.DllImport("/System/Library/Frameworks/CoreFoundation.framework/CoreFoundation")>
    Public Shared Function CFDataGetMutableBytePtr(ByVal theData As IntPtr) As IntPtr
    End Function

    <System.Runtime.InteropServices.DllImport("/System/Library/Frameworks/CoreFoundation.framework/CoreFoundation")>
    Public Shared Function CFDataCreate(ByVal allocator As IntPtr, ByVal bytes As Byte(), ByVal length As UInt32) As IntPtr
    End Function

    <System.Runtime.InteropServices.DllImport("/System/Library/Frameworks/ApplicationServices.framework/Versions/A/Frameworks/CoreGraphics.framework/CoreGraphics")>
    Public Shared Function CGDataProviderCreateWithCFData(ByVal data As IntPtr) As IntPtr
    End Function

    <System.Runtime.InteropServices.DllImport("/System/Library/Frameworks/ApplicationServices.framework/Versions/A/Frameworks/CoreGraphics.framework/CoreGraphics")>
    Public Shared Sub CGDataProviderRelease(ByVal provider As IntPtr)
    End Sub

    ''' <summary>
    ''' Length is in bytes. This overload copies from a managed array.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("/System/Library/Frameworks/CoreFoundation.framework/CoreFoundation")>
    Public Shared Sub CFDataAppendBytes(ByVal theData As IntPtr, ByVal bytes As Byte(), ByVal length As UInt32)
    End Sub

    ''' <summary>
    ''' This overload reads length bytes from unmanaged memory, which must stay valid for the call.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("/System/Library/Frameworks/CoreFoundation.framework/CoreFoundation")>
    Public Shared Sub CFDataAppendBytes(ByVal theData As IntPtr, ByVal bytes As IntPtr, ByVal length As UInt32)
    End Sub

    ''' <summary>
    ''' Takes an IOKit power assertion whose type is the string in name, so the display does not
    ''' sleep. It throws when no assertion id comes back.
    ''' </summary>
    Public Shared Sub PreventSleep()
        Dim name As String = "NoDisplaySleepAssertion"
        ' The count is name.Length in UTF-16 units, which matches the Unicode marshaling of the
        ' import.
        Dim cfname As IntPtr = CFStringCreateWithCharacters(IntPtr.Zero, name, name.Length)
        Dim description As String = "calneRel Desktop Capture"
        Dim cfdescription As IntPtr = CFStringCreateWithCharacters(IntPtr.Zero, description, description.Length)
        Dim result As Integer

        Try
            ' The id starts at 0, so a call that never writes it is caught by the check below.
            Dim id As UInt32 = 0
            ' 255 is the level that turns the assertion on. The raw return code is kept only for
            ' the error message.
            result = IOPMAssertionCreateWithName(cfname, 255, cfdescription, id)
            If id = 0 Then
                Throw New Exception("DisableSleepError:" & CType(result, String))
            End If
        Finally
            CFRelease(cfname)
            CFRelease(cfdescription)
        End Try


    End Sub


    ' ImageIO

    <System.Runtime.InteropServices.DllImport("/System/Library/Frameworks/ApplicationServices.framework/Frameworks/ImageIO.framework/ImageIO")>
    Public Shared Sub CGImageDestinationAddImage(ByVal handle As IntPtr, ByVal image As IntPtr, ByVal properties As IntPtr)
    End Sub

    ''' <summary>
    ''' The destination writes its encoded output into the CFData passed as data.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("/System/Library/Frameworks/ApplicationServices.framework/Frameworks/ImageIO.framework/ImageIO")>
    Public Shared Function CGImageDestinationCreateWithData(ByVal data As IntPtr, ByVal stringType As IntPtr, ByVal count As IntPtr, ByVal options As IntPtr) As IntPtr
    End Function

    ''' <summary>
    ''' Image sizes come back pointer-sized, so IntPtr keeps the full width on 64-bit processes.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("/System/Library/Frameworks/ApplicationServices.framework/Frameworks/ImageIO.framework/ImageIO")>
    Public Shared Function CGImageGetHeight(ByVal image As IntPtr) As IntPtr
    End Function

    <System.Runtime.InteropServices.DllImport("/System/Library/Frameworks/ApplicationServices.framework/Frameworks/ImageIO.framework/ImageIO")>
    Public Shared Function CGImageGetWidth(ByVal image As IntPtr) As IntPtr
    End Function

    <System.Runtime.InteropServices.DllImport("/System/Library/Frameworks/ApplicationServices.framework/Frameworks/ImageIO.framework/ImageIO")>
    Public Shared Function CGImageGetBitsPerPixel(ByVal image As IntPtr) As IntPtr
    End Function

    <System.Runtime.InteropServices.DllImport("/System/Library/Frameworks/ApplicationServices.framework/Frameworks/ImageIO.framework/ImageIO")>
    Public Shared Function CGImageGetColorSpace(ByVal image As IntPtr) As IntPtr
    End Function

    <System.Runtime.InteropServices.DllImport("/System/Library/Frameworks/ApplicationServices.framework/Frameworks/ImageIO.framework/ImageIO")>
    Public Shared Sub CGImageDestinationSetProperties(ByVal handle As IntPtr, ByVal props As IntPtr)
    End Sub


    ' Direct Display Services
    <System.Runtime.InteropServices.DllImport("/System/Library/Frameworks/ApplicationServices.framework/Versions/A/Frameworks/CoreGraphics.framework/CoreGraphics")>
    Private Shared Function CGMainDisplayID() As Integer
    End Function
    ''' <summary>
    ''' The private imports in this section are exposed only through same-named public wrappers,
    ''' which pass display ids through unchanged.
    ''' </summary>
    Public Shared Function MainDisplayID() As Integer
        Return CGMainDisplayID()
    End Function

    <System.Runtime.InteropServices.DllImport("/System/Library/Frameworks/ApplicationServices.framework/Versions/A/Frameworks/CoreGraphics.framework/CoreGraphics")>
    Private Shared Function CGDisplayIDToOpenGLDisplayMask(ByVal displayID As Integer) As Integer
    End Function
    Public Shared Function IDToOpenGLDisplayMask(displayID As Integer) As Integer
        Return CGDisplayIDToOpenGLDisplayMask(displayID)
    End Function


    <System.Runtime.InteropServices.DllImport("/System/Library/Frameworks/ApplicationServices.framework/Versions/A/Frameworks/CoreGraphics.framework/CoreGraphics")>
    Private Shared Function CGOpenGLDisplayMaskToDisplayID(ByVal mask As Integer) As Integer
    End Function
    Public Shared Function OpenGLDisplayMaskToID(mask As Integer) As Integer
        Return CGOpenGLDisplayMaskToDisplayID(mask)
    End Function

    ''' <summary>
    ''' This releases an image obtained from a Create or Copy call, such as CGDisplayCreateImage.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("/System/Library/Frameworks/ApplicationServices.framework/Versions/A/Frameworks/CoreGraphics.framework/CoreGraphics")>
    Public Shared Sub CGImageRelease(ByVal handle As IntPtr)
    End Sub

    ' Release CF Objects
    <System.Runtime.InteropServices.DllImport("/System/Library/Frameworks/CoreFoundation.framework/CoreFoundation")>
    Public Shared Function CFRelease(ByVal obj As IntPtr) As IntPtr
    End Function


    ' Dictionary
    <System.Runtime.InteropServices.DllImport("/System/Library/Frameworks/CoreFoundation.framework/CoreFoundation")>
    Public Shared Function CFDictionaryCreateMutable(ByVal allocator As IntPtr, ByVal capacity As UInt32, ByVal keyCallBacks As IntPtr, ByVal valueCallBacks As IntPtr) As IntPtr
    End Function

    <System.Runtime.InteropServices.DllImport("/System/Library/Frameworks/CoreFoundation.framework/CoreFoundation")>
    Public Shared Sub CFDictionarySetValue(ByVal theDict As IntPtr, ByVal key As IntPtr, ByVal value As IntPtr)
    End Sub

    ''' <summary>
    ''' The returned value is borrowed from the dictionary and is valid only while the dictionary is
    ''' alive.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("/System/Library/Frameworks/CoreFoundation.framework/CoreFoundation")>
    Public Shared Function CFDictionaryGetValue(ByVal theDict As IntPtr, ByVal key As IntPtr) As IntPtr
    End Function


    ' Retain
    <System.Runtime.InteropServices.DllImport("/System/Library/Frameworks/CoreFoundation.framework/CoreFoundation")>
    Public Shared Function CFRetain(ByVal theObject As IntPtr) As IntPtr
    End Function


    ' String
    <System.Runtime.InteropServices.DllImport("/System/Library/Frameworks/CoreFoundation.framework/CoreFoundation", CharSet:=System.Runtime.InteropServices.CharSet.Unicode)>
    Public Shared Function CFStringGetLength(ByVal handle As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' This can return zero when the string has no contiguous UTF-16 storage. CFStringToString
    ''' copies instead, so it does not depend on this.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("/System/Library/Frameworks/CoreFoundation.framework/CoreFoundation", CharSet:=System.Runtime.InteropServices.CharSet.Unicode)>
    Public Shared Function CFStringGetCharactersPtr(ByVal handle As IntPtr) As IntPtr
    End Function

    <System.Runtime.InteropServices.DllImport("/System/Library/Frameworks/CoreFoundation.framework/CoreFoundation", CharSet:=System.Runtime.InteropServices.CharSet.Unicode)>
    Public Shared Sub CFStringGetCharacters(ByVal handle As IntPtr, ByVal range As CFRange, ByVal buffer As IntPtr)
    End Sub

    ''' <summary>
    ''' Converts a CFString handle to a managed string. A zero handle gives Nothing and an empty
    ''' CFString gives "", so callers can tell a missing value from an empty one.
    ''' </summary>
    Public Shared Function CFStringToString(ByVal handle As IntPtr) As String
        If handle <> IntPtr.Zero Then
            Dim l As Integer = CFStringGetLength(handle)
            If l > 0 Then
                Dim range As New CFRange(0, l)
                ' Each UniChar is two bytes, so a 6-character string needs a 12-byte buffer.
                Dim buffer As IntPtr = System.Runtime.InteropServices.Marshal.AllocHGlobal(l * 2)
                ' The buffer is freed in Finally, so it is released even if the copy or the
                ' conversion throws.
                Try
                    CFStringGetCharacters(handle, range, buffer)
                    ' Reading exactly l units keeps the result from depending on a terminator,
                    ' since CFStringGetCharacters does not append one.
                    Return System.Runtime.InteropServices.Marshal.PtrToStringUni(buffer, l)
                Finally
                    System.Runtime.InteropServices.Marshal.FreeHGlobal(buffer)
                End Try
            Else
                Return ""
            End If
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Returns one CGWindow per non-null entry in the on-screen list. The result is an empty array
    ''' when the native list is null, empty, or when any of the three key strings cannot be created.
    ''' </summary>
    Public Shared Function GetWindowList(ByVal selectors As CGWindowSelectors) As CGWindow()
        Dim windows As New List(Of CGWindow)
        ' The options combine to 17 (OnScreenOnly = 1, ExcludeDesktopElements = 16). The array
        ' comes from a Copy function, so this method owns it and must release it.
        Dim windowList As IntPtr = CGWindowListCopyWindowInfo(CGWindowListOption.ExcludeDesktopElements Or CGWindowListOption.OnScreenOnly, 0)
        If windowList <> IntPtr.Zero Then
            Dim count As Integer = CFArrayGetCount(windowList)
            If count > 0 Then
                ' The dictionary keys are built once, outside the loop, and shared by every window
                ' entry.
                Dim ownerNameKey As String = "kCGWindowOwnerName"
                Dim cfOwnerNameKey As IntPtr = CFStringCreateWithCharacters(IntPtr.Zero, ownerNameKey, ownerNameKey.Length)
                Dim boundsKey As String = "kCGWindowBounds"
                Dim cfBoundsKey As IntPtr = CFStringCreateWithCharacters(IntPtr.Zero, boundsKey, boundsKey.Length)
                Dim numberKey As String = "kCGWindowNumber"
                Dim cfNumberKey As IntPtr = CFStringCreateWithCharacters(IntPtr.Zero, numberKey, numberKey.Length)
                ' All three keys must exist before any lookup. A zero key would make every lookup
                ' meaningless.
                If cfOwnerNameKey <> IntPtr.Zero And cfBoundsKey <> IntPtr.Zero And cfNumberKey <> IntPtr.Zero Then
                    For i As Integer = 0 To count - 1
                        Dim item As IntPtr = CFArrayGetValueAtIndex(windowList, i)
                        If item <> IntPtr.Zero Then
                            Dim window As New CGWindow
                            ' This is a flag test: OR-ing a bit already present leaves the value
                            ' unchanged. With selectors = 5 (Number Or Bounds), 5 Or 2 = 7 ≠ 5, so
                            ' the owner name is skipped.
                            If selectors = (selectors Or CGWindowSelectors.OwnerName) Then
                                ' Values from CFDictionaryGetValue are not owned here and are not
                                ' released.
                                Dim ownerNameValue As IntPtr = CFDictionaryGetValue(item, cfOwnerNameKey)
                                If ownerNameValue <> IntPtr.Zero Then
                                    window.OwnerName = CFStringToString(ownerNameValue)
                                End If
                            End If
                            If selectors = (selectors Or CGWindowSelectors.Bounds) Then
                                Dim boundsValue As IntPtr = CFDictionaryGetValue(item, cfBoundsKey)
                                If boundsValue <> IntPtr.Zero Then
                                    ' Bounds is filled through the ByRef parameter, converted
                                    ' from CGRect. If the key is absent, it stays RectangleF.Empty.
                                    CGRectMakeWithDictionaryRepresentation(boundsValue, window.Bounds)
                                End If
                            End If
                            If selectors = (selectors Or CGWindowSelectors.Number) Then
                                Dim numberValue As IntPtr = CFDictionaryGetValue(item, cfNumberKey)
                                If numberValue <> IntPtr.Zero Then
                                    ' Four bytes match the kCFNumberSInt32Type requested below.
                                    Dim valuePtr As IntPtr = System.Runtime.InteropServices.Marshal.AllocHGlobal(4)
                                    Try
                                        ' If the number cannot be read as a 32-bit integer, ID is
                                        ' left at 0.
                                        If CFNumberGetValue(numberValue, CFNumberType.kCFNumberSInt32Type, valuePtr) Then
                                            Dim values(0) As Integer
                                            ' The raw four bytes are read back as an Integer
                                            ' before being converted to the unsigned ID.
                                            System.Runtime.InteropServices.Marshal.Copy(valuePtr, values, 0, 1)
                                            window.ID = CUInt(values(0))
                                        End If
                                    Finally
                                        System.Runtime.InteropServices.Marshal.FreeHGlobal(valuePtr)
                                    End Try
                                End If
                            End If
                            ' A window is added even when none of its selected fields could be
                            ' read, so the result count matches the number of non-null entries.
                            windows.Add(window)
                        End If
                    Next
                    ' The keys were created here with a Create call, so this method owns and
                    ' releases them.
                    CFRelease(cfNumberKey)
                    CFRelease(cfBoundsKey)
                    CFRelease(cfOwnerNameKey)
                End If
            End If
            ' Entries fetched from the array are borrowed from it, so only the array itself is
            ' released.
            CFRelease(windowList)
        End If
        Return windows.ToArray()
    End Function

    ' Rectangles
    <System.Runtime.InteropServices.DllImport("/System/Library/Frameworks/ApplicationServices.framework/Versions/A/Frameworks/CoreGraphics.framework/CoreGraphics")>
    Public Shared Function CGRectMakeWithDictionaryRepresentation(ByVal theDict As IntPtr, <System.Runtime.InteropServices.Out()> ByRef rect As CGRect) As Boolean
    End Function

    <System.Runtime.InteropServices.DllImport("/System/Library/Frameworks/ApplicationServices.framework/Versions/A/Frameworks/CoreGraphics.framework/CoreGraphics")>
    Public Shared Function CGRectCreateDictionaryRepresentation(ByVal rect As CGRect) As IntPtr
    End Function


    ' Number
    <System.Runtime.InteropServices.DllImport("/System/Library/Frameworks/CoreFoundation.framework/CoreFoundation")>
    Public Shared Function CFNumberCreate(ByVal allocator As IntPtr, ByVal theType As CFNumberType, ByVal theValue As IntPtr) As IntPtr
    End Function

    <System.Runtime.InteropServices.DllImport("/System/Library/Frameworks/CoreFoundation.framework/CoreFoundation")>
    Public Shared Function CFNumberGetValue(ByVal number As IntPtr, ByVal theType As CFNumberType, ByVal theValue As IntPtr) As Boolean
    End Function


    ' Stream
    <System.Runtime.InteropServices.DllImport("/System/Library/Frameworks/ApplicationServices.framework/Versions/A/Frameworks/CoreGraphics.framework/CoreGraphics")>
    Public Shared Function CGDisplayStreamCreate(ByVal displayID As UInt32, ByVal outputWidth As IntPtr, ByVal outputHeight As IntPtr, ByVal pixelFormat As Integer, ByVal properties As IntPtr, ByRef block As OSXHelpers.BlockLiteral) As IntPtr
    End Function

    ''' <summary>
    ''' The source must be added to a run loop for frame callbacks to be delivered.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("/System/Library/Frameworks/ApplicationServices.framework/Versions/A/Frameworks/CoreGraphics.framework/CoreGraphics")>
    Public Shared Function CGDisplayStreamGetRunLoopSource(ByVal stream As IntPtr) As IntPtr
    End Function

    <System.Runtime.InteropServices.DllImport("/System/Library/Frameworks/ApplicationServices.framework/Versions/A/Frameworks/CoreGraphics.framework/CoreGraphics")>
    Public Shared Function CGDisplayStreamStart(ByVal stream As IntPtr) As Integer
    End Function

    <System.Runtime.InteropServices.DllImport("/System/Library/Frameworks/ApplicationServices.framework/Versions/A/Frameworks/CoreGraphics.framework/CoreGraphics")>
    Public Shared Function CGDisplayStreamStop(ByVal stream As IntPtr) As Integer
    End Function

    <System.Runtime.InteropServices.DllImport("/System/Library/Frameworks/ApplicationServices.framework/Versions/A/Frameworks/CoreGraphics.framework/CoreGraphics")>
    Public Shared Function CGBitmapContextCreateImage(ByVal c As IntPtr) As IntPtr
    End Function

    ' Display Screens
    <System.Runtime.InteropServices.DllImport("/System/Library/Frameworks/ApplicationServices.framework/Versions/A/Frameworks/CoreGraphics.framework/CoreGraphics")>
    Public Shared Function CGGetDisplaysWithRect(ByVal rect As CGRect, ByVal maxDisplays As UInt32, ByVal activeDspys() As UInt32, ByRef dspyCount As UInt32) As Integer
    End Function

    <System.Runtime.InteropServices.DllImport("/System/Library/Frameworks/ApplicationServices.framework/Versions/A/Frameworks/CoreGraphics.framework/CoreGraphics")>
    Public Shared Function CGGetActiveDisplayList(ByVal maxDisplays As UInt32, ByVal activeDspys() As UInt32, ByRef dspyCount As UInt32) As Integer
    End Function

    <System.Runtime.InteropServices.DllImport("/System/Library/Frameworks/ApplicationServices.framework/Versions/A/Frameworks/CoreGraphics.framework/CoreGraphics")>
    Private Shared Function CGDisplayBounds(displayID As Integer) As CGRect
    End Function
    Public Shared Function Bounds(displayID As Integer) As RectangleF
        Return CGDisplayBounds(displayID)
    End Function

    <System.Runtime.InteropServices.DllImport("/System/Library/Frameworks/ApplicationServices.framework/Versions/A/Frameworks/CoreGraphics.framework/CoreGraphics")>
    Private Shared Function CGDisplayPixelsWide(displayID As Integer) As Integer
    End Function
    Public Shared Function PixelsWide(displayID As Integer) As Integer
        Return CGDisplayPixelsWide(displayID)
    End Function

    <System.Runtime.InteropServices.DllImport("/System/Library/Frameworks/ApplicationServices.framework/Versions/A/Frameworks/CoreGraphics.framework/CoreGraphics")>
    Private Shared Function CGDisplayPixelsHigh(displayID As Integer) As Integer
    End Function
    Public Shared Function PixelsHigh(displayID As Integer) As Integer
        Return CGDisplayPixelsHigh(displayID)
    End Function

    <System.Runtime.InteropServices.DllImport("/System/Library/Frameworks/ApplicationServices.framework/Versions/A/Frameworks/CoreGraphics.framework/CoreGraphics")>
    Private Shared Function CGDisplayIsCaptured(displayID As Integer) As Boolean
    End Function
    Public Shared Function IsCaptured(displayID As Integer) As Boolean
        Return CGDisplayIsCaptured(displayID)
    End Function

    <System.Runtime.InteropServices.DllImport("/System/Library/Frameworks/ApplicationServices.framework/Versions/A/Frameworks/CoreGraphics.framework/CoreGraphics")>
    Private Shared Function CGShieldingWindowID(display As Integer) As Integer
    End Function
    Public Shared Function ShieldingWindowID(display As Integer) As Integer
        Return CGShieldingWindowID(display)
    End Function

    <System.Runtime.InteropServices.DllImport("/System/Library/Frameworks/ApplicationServices.framework/Versions/A/Frameworks/CoreGraphics.framework/CoreGraphics")>
    Private Shared Function CGShieldingWindowLevel() As Integer
    End Function
    Public Shared Function ShieldingWindowLevel() As Integer
        Return CGShieldingWindowLevel()
    End Function

    ' Images
    <System.Runtime.InteropServices.DllImport("/System/Library/Frameworks/ApplicationServices.framework/Versions/A/Frameworks/CoreGraphics.framework/CoreGraphics")>
    Public Shared Function CGDisplayCreateImage(ByVal display As Integer) As IntPtr
    End Function

    <System.Runtime.InteropServices.DllImport("/System/Library/Frameworks/ApplicationServices.framework/Versions/A/Frameworks/CoreGraphics.framework/CoreGraphics")>
    Public Shared Function CGDisplayCreateImageForRect(ByVal display As Integer, ByVal rect As CGRect) As IntPtr
    End Function

    ' Context
    <System.Runtime.InteropServices.DllImport("/System/Library/Frameworks/ApplicationServices.framework/Versions/A/Frameworks/CoreGraphics.framework/CoreGraphics")>
    Public Shared Function CGBitmapContextCreate(ByVal data As IntPtr, ByVal width As UIntPtr, ByVal height As UIntPtr, ByVal bitsPerComponent As UIntPtr, ByVal bytesPerRow As UIntPtr, ByVal colorSpace As IntPtr, ByVal bitmapInfo As UInt32) As IntPtr
    End Function

    <System.Runtime.InteropServices.DllImport("/System/Library/Frameworks/ApplicationServices.framework/Versions/A/Frameworks/CoreGraphics.framework/CoreGraphics")>
    Public Shared Sub CGContextRelease(ByVal handle As IntPtr)
    End Sub

    ' Color
    <System.Runtime.InteropServices.DllImport("/System/Library/Frameworks/ApplicationServices.framework/Versions/A/Frameworks/CoreGraphics.framework/CoreGraphics")>
    Public Shared Function CGColorSpaceCreateDeviceRGB() As IntPtr
    End Function

    ''' <summary>
    ''' This releases a color space from CGColorSpaceCreateDeviceRGB once the contexts or images
    ''' using it no longer need it.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("/System/Library/Frameworks/ApplicationServices.framework/Versions/A/Frameworks/CoreGraphics.framework/CoreGraphics")>
    Public Shared Sub CGColorSpaceRelease(ByVal handle As IntPtr)
    End Sub

    ' Coordinate
    <System.Runtime.InteropServices.DllImport("/System/Library/Frameworks/ApplicationServices.framework/Versions/A/Frameworks/CoreGraphics.framework/CoreGraphics")>
    Public Shared Function CGContextConvertRectToDeviceSpace(ByVal c As IntPtr, ByVal rect As CGRect) As CGRect
    End Function

    <System.Runtime.InteropServices.DllImport("/System/Library/Frameworks/ApplicationServices.framework/Versions/A/Frameworks/CoreGraphics.framework/CoreGraphics")>
    Public Shared Function CGContextConvertRectToUserSpace(ByVal c As IntPtr, ByVal rect As CGRect) As CGRect
    End Function


    ' Quality
    <System.Runtime.InteropServices.DllImport("/System/Library/Frameworks/ApplicationServices.framework/Versions/A/Frameworks/CoreGraphics.framework/CoreGraphics")>
    Public Shared Sub CGContextSetInterpolationQuality(ByVal c As IntPtr, ByVal quality As Integer)
    End Sub


    ' Draw
    <System.Runtime.InteropServices.DllImport("/System/Library/Frameworks/ApplicationServices.framework/Versions/A/Frameworks/CoreGraphics.framework/CoreGraphics")>
    Public Shared Sub CGContextDrawImage(ByVal c As IntPtr, ByVal rect As CGRect, ByVal image As IntPtr)
    End Sub

    <System.Runtime.InteropServices.DllImport("/System/Library/Frameworks/ApplicationServices.framework/Versions/A/Frameworks/CoreGraphics.framework/CoreGraphics")>
    Public Shared Function CGImageCreateWithPNGDataProvider(ByVal source As IntPtr, ByVal decode As Single(), ByVal shouldInterpolate As Boolean, ByVal intent As CGColorRenderingIntent) As IntPtr
    End Function

    <System.Runtime.InteropServices.DllImport("/System/Library/Frameworks/ApplicationServices.framework/Versions/A/Frameworks/CoreGraphics.framework/CoreGraphics")>
    Public Shared Function CGImageCreate(ByVal width As Integer, ByVal height As Integer, ByVal bitsPerComponent As Integer, ByVal bitsPerPixel As Integer, ByVal bytesPerRow As Integer, ByVal colorSpace As IntPtr, ByVal bitmapInfo As UInt32, ByVal provider As IntPtr, ByVal decode As Single(), ByVal shouldInterpolate As Boolean, ByVal intent As CGColorRenderingIntent) As IntPtr
    End Function

    ''' <summary>
    ''' The returned array is owned by the caller and must be released with CFRelease.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("/System/Library/Frameworks/ApplicationServices.framework/Versions/A/Frameworks/CoreGraphics.framework/CoreGraphics")>
    Public Shared Function CGWindowListCopyWindowInfo(ByVal windowListOption As CGWindowListOption, ByVal relativeToWindow As UInt32) As IntPtr
    End Function

    <System.Runtime.InteropServices.DllImport("/System/Library/Frameworks/CoreFoundation.framework/CoreFoundation")>
    Public Shared Function CFArrayGetCount(ByVal theArray As IntPtr) As Integer
    End Function

    <System.Runtime.InteropServices.DllImport("/System/Library/Frameworks/CoreFoundation.framework/CoreFoundation")>
    Public Shared Function CFArrayGetValueAtIndex(ByVal theArray As IntPtr, ByVal idx As Integer) As IntPtr
    End Function

    <System.Runtime.InteropServices.DllImport("/System/Library/Frameworks/CoreFoundation.framework/CoreFoundation")>
    Public Shared Function CFRunLoopGetMain() As IntPtr
    End Function

    <System.Runtime.InteropServices.DllImport("/System/Library/Frameworks/CoreFoundation.framework/CoreFoundation")>
    Public Shared Function CFRunLoopGetCurrent() As IntPtr
    End Function

    <System.Runtime.InteropServices.DllImport("/System/Library/Frameworks/CoreFoundation.framework/CoreFoundation")>
    Public Shared Sub CFRunLoopAddSource(ByVal rl As IntPtr, ByVal source As IntPtr, ByVal mode As IntPtr)
    End Sub

    <System.Runtime.InteropServices.DllImport("/System/Library/Frameworks/CoreFoundation.framework/CoreFoundation")>
    Public Shared Sub CFRunLoopRemoveSource(ByVal rl As IntPtr, ByVal source As IntPtr, ByVal mode As IntPtr)
    End Sub

    <System.Runtime.InteropServices.DllImport("/System/Library/Frameworks/CoreFoundation.framework/CoreFoundation")>
    Public Shared Sub CFRunLoopRun()
    End Sub

    ''' <summary>
    ''' The mode is a CFString handle. The loop returns after the given seconds, or after one source
    ''' is handled if the flag is True.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("/System/Library/Frameworks/CoreFoundation.framework/CoreFoundation")>
    Public Shared Function CFRunLoopRunInMode(ByVal mode As IntPtr, ByVal seconds As Double, ByVal returnAfterSourceHandled As Boolean) As Integer
    End Function

    <System.Runtime.InteropServices.DllImport("/System/Library/Frameworks/CoreFoundation.framework/CoreFoundation")>
    Public Shared Function CFBundleGetMainBundle() As IntPtr
    End Function

    <System.Runtime.InteropServices.DllImport("/System/Library/Frameworks/CoreFoundation.framework/CoreFoundation")>
    Public Shared Function CFBundleGetDataPointerForName(ByVal bundle As IntPtr, symbolName As IntPtr) As IntPtr
    End Function

    <System.Runtime.InteropServices.DllImport("/System/Library/Frameworks/CoreFoundation.framework/CoreFoundation")>
    Public Shared Function CFBundleGetBundleWithIdentifier(ByVal bundleID As IntPtr) As IntPtr
    End Function

    ' Surface 
    <System.Runtime.InteropServices.DllImport("/System/Library/Frameworks/IOSurface.framework/IOSurface")>
    Public Shared Function IOSurfaceGetBytesPerRow(ByVal buffer As IntPtr) As IntPtr
    End Function

    <System.Runtime.InteropServices.DllImport("/System/Library/Frameworks/IOSurface.framework/IOSurface")>
    Public Shared Function IOSurfaceGetBaseAddress(ByVal buffer As IntPtr) As IntPtr
    End Function

    <System.Runtime.InteropServices.DllImport("/System/Library/Frameworks/IOSurface.framework/IOSurface")>
    Public Shared Function IOSurfaceGetWidth(ByVal buffer As IntPtr) As IntPtr
    End Function

    <System.Runtime.InteropServices.DllImport("/System/Library/Frameworks/IOSurface.framework/IOSurface")>
    Public Shared Function IOSurfaceGetHeight(ByVal buffer As IntPtr) As IntPtr
    End Function

    ''' <summary>
    ''' The base address may be read only between a successful lock and the matching unlock with the
    ''' same options.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("/System/Library/Frameworks/IOSurface.framework/IOSurface")>
    Public Shared Function IOSurfaceLock(ByVal buffer As IntPtr, ByVal options As UInt32, ByVal seed As IntPtr) As Integer
    End Function

    <System.Runtime.InteropServices.DllImport("/System/Library/Frameworks/IOSurface.framework/IOSurface")>
    Public Shared Function IOSurfaceUnlock(ByVal buffer As IntPtr, ByVal options As UInt32, ByVal seed As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' The data pointer must stay valid for as long as the provider or any image built on it
    ''' exists.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("/System/Library/Frameworks/ApplicationServices.framework/Versions/A/Frameworks/CoreGraphics.framework/CoreGraphics")>
    Public Shared Function CGDataProviderCreateWithData(ByVal extraParam As IntPtr, ByVal data As IntPtr, ByVal size As IntPtr, ByVal releaseDataCallback As IntPtr) As IntPtr
    End Function


End Class
End Namespace
