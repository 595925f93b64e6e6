''' <summary>
''' One attribute of a host object: index slot_index of the object behind slot_ic.
''' </summary>
Public Class Slot
    Friend slot_ic As SmaragdBridge
    Friend slot_index As Integer

    <DllImport("smaragdwork.exe", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function S10namebyindex(ByVal rds As IntPtr, ByVal index As Integer) As IntPtr
    End Function
    <DllImport("smaragdwork.exe", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function S10typebyindex(ByVal rds As IntPtr, ByVal index As Integer) As IntPtr
    End Function

    ''' <summary>
    ''' The attribute's name; "" past the last attribute.
    ''' </summary>
    ReadOnly Property Name() As String
        Get
            Dim a As IntPtr = S10namebyindex(slot_ic.Handle, slot_index)
            If a = 0 Then Return ""
            Return Marshal.PtrToStringBSTR(a)
        End Get
    End Property

    ''' <summary>
    ''' The attribute's type: String, Integer, Decimal, Double, Date, Boolean, Object or Folder.
    ''' </summary>
    ReadOnly Property Type() As String
        Get
            Return Marshal.PtrToStringBSTR(S10typebyindex(slot_ic.Handle, slot_index))
        End Get
    End Property

    ''' <summary>
    ''' Reads and writes the attribute through the bridge, by its type. Another type reads as
    ''' Nothing and ignores writes.
    ''' </summary>
    Property Value() As Object
        Get
            Select Case Type
                Case "String" : Return slot_ic.StringByIndex(slot_index)
                Case "Integer" : Return slot_ic.IntegerByIndex(slot_index)
                Case "Decimal" : Return slot_ic.DecimalByIndex(slot_index)
                Case "Double" : Return slot_ic.DoubleByIndex(slot_index)
                Case "Date" : Return slot_ic.DateByIndex(slot_index)
                Case "Boolean" : Return slot_ic.BooleanByIndex(slot_index)
                Case "Object" : Return slot_ic.ObjectByIndex(slot_index)
                Case "Folder" : Return slot_ic.FolderByIndex(slot_index)
            End Select
            Return Nothing
        End Get
        Set(ByVal value As Object)
            Select Case Type
                Case "String" : slot_ic.StringByIndex(slot_index) = value
                Case "Integer" : slot_ic.IntegerByIndex(slot_index) = value
                Case "Decimal" : slot_ic.DecimalByIndex(slot_index) = value
                Case "Double" : slot_ic.DoubleByIndex(slot_index) = value
                Case "Date" : slot_ic.DateByIndex(slot_index) = value
                Case "Boolean" : slot_ic.BooleanByIndex(slot_index) = value
                Case "Object" : slot_ic.ObjectByIndex(slot_index) = value
                Case "Folder" : slot_ic.FolderByIndex(slot_index) = value
            End Select
        End Set
    End Property

    ''' <summary>
    ''' Hands a value, such as a dialog's result, to the attribute, converted to its type.
    ''' </summary>
    Sub SetUserInput(ByVal value As Object)
        Me.Value = value
    End Sub
End Class
