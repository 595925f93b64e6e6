''' <summary>
''' COM-visible folder: the rows of objects in attribute attrno of host object rds. The host
''' creates it and calls OnCreate, as it does for SmaragdBridge.
''' </summary>
<ComClass(Folder.ClassId, Folder.InterfaceId, Folder.EventsId)> Public Class Folder
    Implements IEnumerable(Of Any)
    Friend rds As IntPtr
    Friend attrno As Integer

    <DllImport("smaragdwork.exe", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function S10foldercount(ByVal rds As IntPtr, ByVal attrno As Integer) As Integer
    End Function
    <DllImport("smaragdwork.exe", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function S10folderbyoffset(ByVal rds As IntPtr, ByVal attrno As Integer, ByVal offset As Integer) As IntPtr
    End Function
    <DllImport("smaragdwork.exe", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function S10folderclear(ByVal rds As IntPtr, ByVal attrno As Integer) As Boolean
    End Function

    ' *** Class IDs for COM ***
    Public Const ClassId As String = "1f29d328-d6d9-483e-bef7-a52f885a35e1"
    Public Const InterfaceId As String = "c5c83430-917a-4bd9-977a-2efad26ee193"
    Public Const EventsId As String = "9e9eee1d-02c7-4266-8bb5-d80f387d6491"

    Public Sub OnCreate(ByVal myrds As IntPtr, ByVal myattrno As Integer)
        rds = myrds
        attrno = myattrno
    End Sub

    ReadOnly Property Count() As Integer
        Get
            Return S10foldercount(rds, attrno)
        End Get
    End Property

    ''' <summary>
    ''' The business object of the row at a 0-based offset; Nothing if there is none.
    ''' </summary>
    Function ByOffset(ByVal offset As Integer) As Any
        Dim a As IntPtr = S10folderbyoffset(rds, attrno, offset)
        If a = 0 Then Return Nothing
        Dim ic As SmaragdBridge = Marshal.GetTypedObjectForIUnknown(a, GetType(Global.S10Net.SmaragdBridge))
        Return ic.S10Netobject
    End Function

    Function Clear() As Boolean
        Return S10folderclear(rds, attrno)
    End Function

    Function GetEnumerator() As IEnumerator(Of Any) Implements IEnumerable(Of Any).GetEnumerator
        Return New folderEnumeratorAny(Me)
    End Function
    Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return New folderEnumerator(Me)
    End Function
End Class
