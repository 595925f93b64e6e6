''' <summary>
''' COM-visible factory for one .NET business class. The host creates one per class, calls
''' Initialize with the assembly's simple name and the class's full name, and hands it to
''' SmaragdBridge.OnCreate for each host object of that class.
''' </summary>
<ComClass(Factory.ClassId, Factory.InterfaceId, Factory.EventsId)> Public Class Factory
    ' *** Class IDs for COM ***
    Public Const ClassId As String = "5c5fbb4c-d88d-41c9-85be-cff35bd457ae"
    Public Const InterfaceId As String = "725a5bf4-adee-48d9-92bc-15a1cddc762c"
    Public Const EventsId As String = "032ab8c7-9f6b-4bc9-9b54-ba0fd865cc9a"

    ''' <summary>
    ''' The form of every business method that CallByName can run: a Sub with no parameters.
    ''' </summary>
    Public Delegate Sub func0()

    Friend netassembly As String
    Friend netclass As String
    Friend slotindex_initialized As Boolean = False
    Friend session As New session
    Friend m_oncreate As Reflection.MethodInfo
    ''' <summary>
    ''' The class's public methods that fit func0. mdelegate and mobject cache, per entry, the
    ''' delegate that CallByName built and the object it is bound to.
    ''' </summary>
    Friend m() As Reflection.MethodInfo
    Friend mdelegate() As func0
    Friend mobject() As Object
    Private nettype As Type
    Private prevstrings As New Dictionary(Of Integer, String)

    Public Sub Initialize(ByVal assemblyname As String, ByVal classname As String)
        netassembly = assemblyname
        netclass = classname
        ' A class or assembly that cannot be found leaves the factory uninitialized.
        nettype = Type.GetType(classname & ", " & assemblyname)
        If nettype Is Nothing Then Return
        m_oncreate = nettype.GetMethod("OnCreate", New Type() {GetType(SmaragdBridge)})
        m = Array.FindAll(nettype.GetMethods(), Function(x) Not x.IsStatic AndAlso x.ReturnType Is GetType(Void) AndAlso x.GetParameters().Length = 0)
        ReDim mdelegate(m.Length - 1)
        ReDim mobject(m.Length - 1)
    End Sub

    ''' <summary>
    ''' True once Initialize found the class.
    ''' </summary>
    Friend ReadOnly Property initialized() As Boolean
        Get
            Return nettype IsNot Nothing
        End Get
    End Property

    Friend ReadOnly Property netcreate() As Object
        Get
            Return Activator.CreateInstance(nettype)
        End Get
    End Property

    ''' <summary>
    ''' The 1-based position of the method in m, or 0 if the class has none of that name. Case is
    ''' ignored, as in Visual Basic.
    ''' </summary>
    Friend Function methodindex(ByVal name As String) As Integer
        Return Array.FindIndex(m, Function(x) String.Compare(x.Name, name, True) = 0) + 1
    End Function

    ''' <summary>
    ''' The string that StringByIndex last transferred for a slot index; Nothing until one is.
    ''' </summary>
    Friend Property prevstring(ByVal index As Integer) As String
        Get
            Dim s As String = Nothing
            prevstrings.TryGetValue(index, s)
            Return s
        End Get
        Set(ByVal value As String)
            prevstrings(index) = value
        End Set
    End Property
End Class
