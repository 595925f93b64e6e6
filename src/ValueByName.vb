''' <summary>
''' Gives read and write access by name to slots found through Slots, which must be set before the
''' default property is used. A read of an unknown name returns Nothing, and a write to one is
''' ignored. A write to a known slot converts the value to the type named by that slot's Type
''' string.
''' </summary>
Public Class ValueByName

    Friend Slots As SmaragdBridge

    Default Public Property Value(name As String) As Object

        Get

            Dim Item As Slot = Slots.SlotByName(name)

            Return If(Item Is Nothing, Nothing, Item.Value)

        End Get

        Set(ByVal Value As Object)

            Dim Item As Slot = Slots.SlotByName(name)
            If Item Is Nothing Then Exit Property

            ' A Type string matching no case leaves the slot unchanged, and a value CType cannot
            ' convert throws.
            Select Case Item.Type
                Case "String"
                    Item.Value = CType(Value, [String])
                Case "Integer"
                    Item.Value = CType(Value, [Int32])
                Case "Decimal"
                    Item.Value = CType(Value, [Decimal])
                Case "Double"
                    Item.Value = CType(Value, [Double])
                Case "Date"
                    Item.Value = CType(Value, DateTime)
                Case "Boolean"
                    Item.Value = CType(Value, [Boolean])
                Case "Object"
                    Item.Value = CType(Value, Any)
                Case "Folder"
                    Item.Value = CType(Value, Folder)
            End Select


        End Set

    End Property

End Class
