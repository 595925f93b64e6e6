''' <summary>
''' A business class as the host loads one: it inherits Any and has parameterless Subs.
''' </summary>
Public Class Order
    Inherits Any
    ''' <summary>
    ''' Book adds one on each call, so a test can tell how often, and on which object, CallByName
    ''' ran it.
    ''' </summary>
    Public Booked As Integer
    Public Sub Book()
        Booked += 1
    End Sub
    Public Sub Cancel()
        Booked = 0
    End Sub
End Class

Public Class BridgeTests

    Private Function OrderFactory() As Factory
        Dim f As New Factory
        ' Initialize joins the two names as "class, assembly" for Type.GetType, so the class needs
        ' its full name here.
        f.Initialize("S10Net.Tests", "S10Net.Tests.Order")
        Return f
    End Function

    <Fact>
    Public Sub FactorySetsUpABusinessClass()
        Dim f As Factory = OrderFactory()
        Assert.True(f.initialized)
        Dim a As Object = f.netcreate
        Assert.IsType(Of Order)(a)
        ' netcreate makes a new instance on every read.
        Assert.NotSame(a, f.netcreate)
        Assert.Equal("OnCreate", f.m_oncreate.Name)
        Dim i As Integer = f.methodindex("book")
        ' methodindex is 1-based and ignores case, so "book" finds Book at m(i - 1).
        Assert.Equal("Book", f.m(i - 1).Name)
        Assert.Equal(0, f.methodindex("Ship"))

        Dim missing As New Factory
        ' No such class exists, so Type.GetType gives Nothing and the factory stays uninitialized.
        missing.Initialize("S10Net.Tests", "S10Net.Tests.Invoice")
        Assert.False(missing.initialized)
    End Sub

    <Fact>
    Public Sub CallByNameRunsTheMethodOfEachObject()
        Dim f As Factory = OrderFactory()
        Dim first As New Order, second As New Order
        Dim b1 As New SmaragdBridge With {.ComFactory = f, .S10Netobject = first}
        Dim b2 As New SmaragdBridge With {.ComFactory = f, .S10Netobject = second}

        ' The test expects a name with index -1 to return the method's 1-based index, and an empty
        ' name with that index to run the same method.
        Dim i As Integer = b1.CallByName("BOOK", -1)
        Assert.Equal(f.methodindex("Book"), i)
        Assert.Equal(i, b1.CallByName("", i))
        b2.CallByName("", i)
        ' first was booked by name and then by index, second only once, so each bridge runs the
        ' method on its own object.
        Assert.Equal(2, first.Booked)
        Assert.Equal(1, second.Booked)
        Assert.Equal(0, b1.CallByName("Ship", -1))
    End Sub

End Class
