Imports System.Runtime.InteropServices

Namespace dortaTor
    Public NotInheritable Class OSXHelpers

        ''' <summary>
        ''' The memory layout of a C block. CGDisplayStreamCreate copies it and calls invoke with the
        ''' block as the first argument.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential)>
        Public Structure BlockLiteral
            Public isa As IntPtr
            Public flags As Integer
            Public reserved As Integer
            Public invoke As IntPtr
            Public descriptor As IntPtr

            ''' <summary>
            ''' A stack block (no copy or dispose helpers) whose descriptor holds the block's size.
            ''' The delegate must be kept alive by the caller.
            ''' </summary>
            Public Sub SetupBlock(ByVal callback As [Delegate])
                isa = Dlfcn.GetIndirect(Dlfcn.LibSystem, "_NSConcreteStackBlock", False)
                flags = 0
                reserved = 0
                invoke = Marshal.GetFunctionPointerForDelegate(callback)
                ' struct { unsigned long reserved; unsigned long size; }
                descriptor = Marshal.AllocHGlobal(IntPtr.Size * 2)
                Marshal.WriteIntPtr(descriptor, IntPtr.Zero)
                Marshal.WriteIntPtr(descriptor, IntPtr.Size, New IntPtr(Marshal.SizeOf(GetType(BlockLiteral))))
            End Sub
        End Structure

        Public NotInheritable Class Dlfcn
            Public Const LibSystem As String = "/usr/lib/libSystem.dylib"
            Private Const CoreFoundation As String = "/System/Library/Frameworks/CoreFoundation.framework/CoreFoundation"
            Private Const RTLD_NOW As Integer = 2

            <DllImport(LibSystem)>
            Private Shared Function dlopen(ByVal path As String, ByVal mode As Integer) As IntPtr
            End Function

            <DllImport(LibSystem)>
            Private Shared Function dlsym(ByVal handle As IntPtr, ByVal symbol As String) As IntPtr
            End Function

            ''' <summary>
            ''' The address of symbol in the library at path, or, when read is True, the pointer
            ''' stored there. Zero when the library or the symbol is missing.
            ''' </summary>
            Friend Shared Function GetIndirect(ByVal path As String, ByVal symbol As String, ByVal read As Boolean) As IntPtr
                Dim handle As IntPtr = dlopen(path, RTLD_NOW)
                If handle = IntPtr.Zero Then Return IntPtr.Zero
                Dim p As IntPtr = dlsym(handle, symbol)
                If p = IntPtr.Zero Or Not read Then Return p
                Return Marshal.ReadIntPtr(p)
            End Function

            ''' <summary>
            ''' The address of CoreFoundation's exported data of that name, such as
            ''' kCFTypeDictionaryKeyCallBacks.
            ''' </summary>
            Public Shared Function CoreFoundationData(ByVal symbol As String) As IntPtr
                Return GetIndirect(CoreFoundation, symbol, False)
            End Function

            ''' <summary>
            ''' CoreFoundation's kCFBooleanFalse.
            ''' </summary>
            Public Shared Function CFBooleanFalse() As IntPtr
                Return GetIndirect(CoreFoundation, "kCFBooleanFalse", True)
            End Function
        End Class
    End Class
End Namespace
