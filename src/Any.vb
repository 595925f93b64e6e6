' Wraps a native object that is created lazily from a class name through S10create in
' smaragdwork.exe, and exposes it as a SmaragdBridge. ComObject caches the bridge in myic, and
' ByName wraps that bridge, so S10classname has to be set before the first read. A single shared
' session is visible to every Any. Two enumerators walk a Folder by offset, one untyped and one
' typed as Any.
Imports System.Runtime.InteropServices
Imports System.Web
Imports System.Collections.Generic
Imports System.Collections

Public Class Any
#Region "S10create release"
    Friend myic As SmaragdBridge = Nothing
    Private Declare Function S10create Lib "smaragdwork.exe" (ByVal name As System.IntPtr) As System.IntPtr
    Private Declare Function S10release Lib "smaragdwork.exe" (ByVal rds As System.IntPtr) As Boolean
#End Region
    Friend myS10classname As String = Nothing
    ''' <summary>
    ''' This is Shared, so setmys10session replaces the session seen through UserSession by every
    ''' Any instance.
    ''' </summary>
    Friend Shared mys10session As session = Nothing
    Friend Sub setmys10session(ByVal s As session)
        mys10session = s
    End Sub
    Public Shared ReadOnly Property UserSession As session
        Get
            Return mys10session
        End Get
    End Property

    ''' <summary>
    ''' This does nothing when ComFactory.netassembly is "S10Net". Otherwise it only reports an info
    ''' message that names the assembly and class.
    ''' </summary>
    Public Sub Initialize_slotindex() 'used only in VB.net classes
        If ComObject.ComFactory.netassembly <> "S10Net" Then 'is a new class
            ComObject.InfoMessageInt("Method 'Initialize_slotindex' is missing in '" & ComObject.ComFactory.netassembly & "." & ComObject.ComFactory.netclass & "'", "")
        End If
    End Sub
    Public Sub OnCreate(ByVal myic As SmaragdBridge) 'called when myic is allocated
        Me.myic = myic
    End Sub

    ''' <summary>
    ''' Each read builds a new ValueByName over ComObject, so reading this property may create the
    ''' native object.
    ''' </summary>
    Public ReadOnly Property ByName As ValueByName
        'use as in ?Any.Byname.keyword=value   or   Any.Byname.keyword=value
        Get
            Dim x As New ValueByName
            x.Slots = ComObject
            Return x
        End Get
    End Property
    Public ReadOnly Property ComObject As SmaragdBridge
        Get
            If myic IsNot Nothing Then Return myic
            ' The class name is passed as a BSTR and freed right after the call. A zero pointer
            ' returns Nothing and leaves myic unset, so the next read tries the creation again.
            Dim p As System.IntPtr = 0
            Dim t As System.IntPtr = Marshal.StringToBSTR(S10classname)
            p = S10create(t)
            Marshal.FreeBSTR(t)
            If p = 0 Then
                Return Nothing
            End If
            myic = Marshal.GetTypedObjectForIUnknown(p, GetType(SmaragdBridge))
            ' This back-reference lets the bridge reach this .NET wrapper.
            myic.S10Netobject = Me
            Return myic
        End Get
    End Property
    Public Property S10classname() As String
        Get
            Return myS10classname
        End Get
        Set(ByVal value As String)
            ' The name can be written only once. Assigning Nothing keeps it unset, so a later
            ' assignment still takes effect.
            If myS10classname Is Nothing Then
                myS10classname = value
            End If
        End Set
    End Property

End Class
Public Class folderEnumerator : Implements IEnumerator
    Private f As Folder
    ''' <summary>
    ''' The index starts at -1 so the first MoveNext lands on offset 0. With Count 3, the offsets
    ''' visited are 0, 1 and 2, and the fourth MoveNext returns False.
    ''' </summary>
    Private i As Integer
    Public Sub New(ByVal f As Folder)
        Me.f = f : i = -1
    End Sub
    Public ReadOnly Property Current As Object Implements IEnumerator.Current
        Get
            Return f.ByOffset(i)
        End Get
    End Property
    Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
        i += 1
        Return (i < f.Count)
    End Function
    Public Sub Reset() Implements IEnumerator.Reset
        i = -1
    End Sub

End Class
Public Class folderEnumeratorAny : Implements System.Collections.Generic.IEnumerator(Of Any)
    Private f As Folder
    Private i As Integer
    Public Sub New(ByVal f As Folder)
        Me.f = f : i = -1
    End Sub

    Public ReadOnly Property Current As Any Implements IEnumerator(Of Any).Current
        Get
            Return f.ByOffset(i)
        End Get
    End Property

    ''' <summary>
    ''' The untyped Current returns the same element as the typed one.
    ''' </summary>
    Private ReadOnly Property IEnumerator_Current As Object Implements IEnumerator.Current
        Get
            Return f.ByOffset(i)
        End Get
    End Property

    Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
        i += 1
        Return (i < f.Count)
    End Function

    Public Sub Reset() Implements IEnumerator.Reset
        i = -1
    End Sub


#Region "IDisposable Support"
    Private disposedValue As Boolean = False ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
