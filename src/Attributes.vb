''' <summary>
''' Names the table a class maps to. With no name, FindTableColumnsMetaInfo uses the class's name.
''' </summary>
<AttributeUsage(AttributeTargets.Class)>
Public Class TableAttribute
    Inherits Attribute

    Public ReadOnly Property Name As String

    Public Sub New(Optional ByVal Name As String = "")
        Me.Name = Name
    End Sub

End Class

''' <summary>
''' Names the column a property maps to. With no name, FindTableColumnsMetaInfo uses the property's
''' name.
''' </summary>
<AttributeUsage(AttributeTargets.Property)>
Public Class ColumnAttribute
    Inherits Attribute

    Public ReadOnly Property Name As String

    Public Sub New(Optional ByVal Name As String = "")
        Me.Name = Name
    End Sub

End Class

''' <summary>
''' Sets how a property's values are converted, in place of the type inferred from the property.
''' </summary>
<AttributeUsage(AttributeTargets.Property)>
Public Class DataTypeAttribute
    Inherits Attribute

    Public ReadOnly Property ColumnType As ColumnTypes

    Public Sub New(ByVal ColumnType As ColumnTypes)
        Me.ColumnType = ColumnType
    End Sub

End Class

''' <summary>Marks the key column that UpdateData and DeleteData find a row by.</summary>
<AttributeUsage(AttributeTargets.Property)>
Public Class PrimaryKeyAttribute
    Inherits Attribute
End Class

''' <summary>Marks a column the database numbers: InsertData leaves it out while its value is 0.</summary>
<AttributeUsage(AttributeTargets.Property)>
Public Class AutoincrementAttribute
    Inherits Attribute
End Class

''' <summary>Marks a column the database computes: it is never written.</summary>
<AttributeUsage(AttributeTargets.Property)>
Public Class ProgrammableAttribute
    Inherits Attribute
End Class
