' Stand-in for DevExpress XPO (DevExpress.Xpo, DevExpress.Data.Filtering): the members that MPXero
' calls, keeping persistent objects in the host's database over the plain ADO.NET connection that
' the host hands in. A class is a table and a writable property a column, both of the same name
' unless [Persistent] names them; a property whose type is a persistent class holds its key.

Namespace DevExpress.Xpo.DB

    Public Enum AutoCreateOption
        None
    End Enum

End Namespace

Namespace DevExpress.Xpo

    Public Interface IDataLayer
        ReadOnly Property Connection As IDbConnection
    End Interface

    Public Class XpoDefault

        Public Shared Property DataLayer As IDataLayer

        ''' <summary>
        ''' A data layer over an open connection; the tables must exist already.
        ''' </summary>
        Public Shared Function GetDataLayer(connection As IDbConnection, autoCreateOption As DB.AutoCreateOption) As IDataLayer
            ' The option is ignored, so nothing is ever created and the tables must already exist;
            ' XPO's own GetDataLayer creates missing tables and columns when given an option other
            ' than None or SchemaAlreadyExists.
            Return New ConnectionDataLayer With {.Connection = connection}
        End Function

        Private Class ConnectionDataLayer
            Implements IDataLayer
            Public Property Connection As IDbConnection Implements IDataLayer.Connection
        End Class

    End Class

    <AttributeUsage(AttributeTargets.Property)>
    Public Class KeyAttribute
        Inherits Attribute
    End Class

    <AttributeUsage(AttributeTargets.Class Or AttributeTargets.Property)>
    Public Class PersistentAttribute
        Inherits Attribute
        Public ReadOnly Property Name As String
        Public Sub New(name As String)
            Me.Name = name
        End Sub
    End Class

    Public MustInherit Class XPLiteObject

        Public ReadOnly Property Session As UnitOfWork

        ''' <summary>
        ''' An object constructed here is new: the next CommitChanges inserts it.
        ''' </summary>
        Public Sub New(session As UnitOfWork)
            Me.Session = session
            session.Created.Add(Me)
        End Sub

    End Class

    Public Class UnitOfWork

        Friend ReadOnly Created As New List(Of XPLiteObject)
        ' One object per class and key, with its column values as last read or written.
        Private ReadOnly _objects As New Dictionary(Of (Type, Object), XPLiteObject)
        Private ReadOnly _saved As New Dictionary(Of XPLiteObject, Object())
        Private ReadOnly _layer As IDataLayer

        Public Sub New(layer As IDataLayer)
            _layer = layer
        End Sub

        Public Function FindObject(Of T As XPLiteObject)(criteria As CriteriaOperator) As T
            Return New XPCollection(Of T)(Me, criteria).FirstOrDefault
        End Function

        ''' <summary>
        ''' Each INSERT and UPDATE below runs as a separate command, and nothing opens a transaction
        ''' around them, whereas XPO's UnitOfWork commits all of its changes in one transaction and
        ''' rolls that back when a statement fails.
        ''' </summary>
        Public Sub CommitChanges()
            For Each obj In Created.ToList
                Dim type = obj.GetType, key = KeyOf(type), members = MembersOf(type)
                If key.PropertyType Is GetType(Guid) AndAlso key.GetValue(obj).Equals(Guid.Empty) Then key.SetValue(obj, Guid.NewGuid)
                Using cmd = _layer.Connection.CreateCommand
                    cmd.CommandText = $"INSERT INTO {ColumnOf(type)} ({String.Join(", ", members.Select(AddressOf ColumnOf))}) VALUES ({String.Join(", ", members.Select(Function(m) AddParameter(cmd, m.GetValue(obj))))})"
                    cmd.ExecuteNonQuery()
                End Using
                Created.Remove(obj)
                _objects((type, key.GetValue(obj))) = obj
                _saved(obj) = ValuesOf(obj)
            Next
            For Each obj In _objects.Values
                Dim members = MembersOf(obj.GetType), now = ValuesOf(obj), before = _saved(obj)
                Dim changed = Enumerable.Range(0, members.Length).Where(Function(i) Not Equals(now(i), before(i))).ToList
                If changed.Count = 0 Then Continue For
                Using cmd = _layer.Connection.CreateCommand
                    Dim key = KeyOf(obj.GetType)
                    cmd.CommandText = $"UPDATE {ColumnOf(obj.GetType)} SET {String.Join(", ", changed.Select(Function(i) ColumnOf(members(i)) & " = " & AddParameter(cmd, now(i))))} WHERE {ColumnOf(key)} = {AddParameter(cmd, key.GetValue(obj))}"
                    cmd.ExecuteNonQuery()
                End Using
                _saved(obj) = now
            Next
        End Sub

        ''' <summary>
        ''' The objects of a class whose rows match the criteria (all rows when it is Nothing); a row
        ''' already loaded in this unit of work gives the object it gave before, as it is now.
        ''' </summary>
        Friend Function Load(type As Type, criteria As CriteriaOperator) As List(Of XPLiteObject)
            Dim rows As New List(Of Dictionary(Of String, Object))
            Using cmd = _layer.Connection.CreateCommand
                cmd.CommandText = $"SELECT * FROM {ColumnOf(type)}" & If(criteria Is Nothing, "", " WHERE " & criteria.ToSql(cmd, type))
                ' All rows are read before references are followed, since those read the same connection.
                Using reader = cmd.ExecuteReader
                    While reader.Read
                        rows.Add(Enumerable.Range(0, reader.FieldCount).ToDictionary(Function(i) reader.GetName(i), Function(i) reader.GetValue(i), StringComparer.OrdinalIgnoreCase))
                    End While
                End Using
            End Using
            Return rows.Select(Function(row) Materialise(type, row)).ToList
        End Function

        Private Function Materialise(type As Type, row As Dictionary(Of String, Object)) As XPLiteObject
            Dim key = KeyOf(type), id = FromDb(row(ColumnOf(key)), key.PropertyType), obj As XPLiteObject = Nothing
            If _objects.TryGetValue((type, id), obj) Then Return obj
            obj = Activator.CreateInstance(type, Me)
            Created.Remove(obj)
            _objects((type, id)) = obj
            For Each m In MembersOf(type).Where(Function(p) row.ContainsKey(ColumnOf(p)))
                Dim value = row(ColumnOf(m))
                If Not IsPersistent(m.PropertyType) Then
                    m.SetValue(obj, FromDb(value, m.PropertyType))
                ElseIf value IsNot DBNull.Value Then
                    Dim refKey = KeyOf(m.PropertyType), refId = FromDb(value, refKey.PropertyType), ref As XPLiteObject = Nothing
                    If Not _objects.TryGetValue((m.PropertyType, refId), ref) Then ref = Load(m.PropertyType, New OperandProperty(refKey.Name) = refId).FirstOrDefault
                    m.SetValue(obj, ref)
                End If
            Next
            _saved(obj) = ValuesOf(obj)
            Return obj
        End Function

        Private Shared Function FromDb(value As Object, type As Type) As Object
            If value Is DBNull.Value Then Return If(type.IsValueType, Activator.CreateInstance(type), Nothing)
            If type Is GetType(Guid) AndAlso TypeOf value Is String Then Return Guid.Parse(value)
            If type.IsEnum Then Return [Enum].ToObject(type, value)
            Return Convert.ChangeType(value, type)
        End Function

        ''' <summary>
        ''' Adds a parameter for the value (a persistent object as its key) and returns its name.
        ''' </summary>
        Friend Shared Function AddParameter(cmd As IDbCommand, value As Object) As String
            Dim p = cmd.CreateParameter
            p.ParameterName = "@p" & cmd.Parameters.Count
            If TypeOf value Is XPLiteObject Then value = KeyValue(value)
            p.Value = If(value Is Nothing, DBNull.Value, If(TypeOf value Is [Enum], Convert.ToInt32(value), value))
            cmd.Parameters.Add(p)
            Return p.ParameterName
        End Function

        Friend Shared Function ColumnOf(member As MemberInfo) As String
            Return If(member.GetCustomAttribute(Of PersistentAttribute)?.Name, member.Name)
        End Function

        Private Shared Function IsPersistent(type As Type) As Boolean
            Return GetType(XPLiteObject).IsAssignableFrom(type)
        End Function

        Private Shared Function MembersOf(type As Type) As PropertyInfo()
            Return type.GetProperties.Where(Function(p) p.CanRead AndAlso p.CanWrite).ToArray
        End Function

        Friend Shared Function KeyValue(obj As XPLiteObject) As Object
            Return KeyOf(obj.GetType).GetValue(obj)
        End Function

        Private Shared Function KeyOf(type As Type) As PropertyInfo
            Return MembersOf(type).First(Function(p) p.IsDefined(GetType(KeyAttribute)))
        End Function

        Private Shared Function ValuesOf(obj As XPLiteObject) As Object()
            Return MembersOf(obj.GetType).Select(Function(m) m.GetValue(obj)).ToArray
        End Function

    End Class

    Public Class XPCollection(Of T As XPLiteObject)
        Implements IEnumerable(Of T)

        Private ReadOnly _objects As List(Of T)

        Public Sub New(session As UnitOfWork, Optional criteria As CriteriaOperator = Nothing)
            ' The rows are read at once, while the collection is constructed; XPO's XPCollection
            ' loads its objects only when first accessed.
            _objects = session.Load(GetType(T), criteria).Cast(Of T).ToList
        End Sub

        ''' <summary>
        ''' The object of this collection with that key, or Nothing.
        ''' </summary>
        Public Function Lookup(key As Object) As T
            Return _objects.FirstOrDefault(Function(o) UnitOfWork.KeyValue(o).Equals(key))
        End Function

        Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
            Return _objects.GetEnumerator
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _objects.GetEnumerator
        End Function

    End Class

End Namespace

Namespace DevExpress.Data.Filtering

    Public MustInherit Class CriteriaOperator

        ''' <summary>
        ''' The criterion as SQL over the columns of the class, its values added as parameters.
        ''' </summary>
        Friend MustOverride Function ToSql(cmd As IDbCommand, type As Type) As String

        Public Shared Function [And](ParamArray operands As CriteriaOperator()) As CriteriaOperator
            Return New GroupOperator With {.Operands = operands}
        End Function

        Private Class GroupOperator
            Inherits CriteriaOperator
            Public Operands As CriteriaOperator()
            Friend Overrides Function ToSql(cmd As IDbCommand, type As Type) As String
                Return String.Join(" AND ", Operands.Select(Function(o) "(" & o.ToSql(cmd, type) & ")"))
            End Function
        End Class

    End Class

    Public Class OperandProperty

        Public ReadOnly Property PropertyName As String

        Public Sub New(propertyName As String)
            Me.PropertyName = propertyName
        End Sub

        Public Function IsNotNull() As CriteriaOperator
            Return New BinaryOperator(PropertyName, "IS NOT NULL", Nothing)
        End Function

        Public Shared Operator =(left As OperandProperty, right As Object) As CriteriaOperator
            Return New BinaryOperator(left.PropertyName, "=", right)
        End Operator

        Public Shared Operator <>(left As OperandProperty, right As Object) As CriteriaOperator
            Return New BinaryOperator(left.PropertyName, "<>", right)
        End Operator

        Public Shared Operator <(left As OperandProperty, right As Object) As CriteriaOperator
            Return New BinaryOperator(left.PropertyName, "<", right)
        End Operator

        Public Shared Operator >(left As OperandProperty, right As Object) As CriteriaOperator
            Return New BinaryOperator(left.PropertyName, ">", right)
        End Operator

        Public Shared Operator <=(left As OperandProperty, right As Object) As CriteriaOperator
            Return New BinaryOperator(left.PropertyName, "<=", right)
        End Operator

        Public Shared Operator >=(left As OperandProperty, right As Object) As CriteriaOperator
            Return New BinaryOperator(left.PropertyName, ">=", right)
        End Operator

    End Class

    Public Class BinaryOperator
        Inherits CriteriaOperator

        Private ReadOnly _property As String, _operator As String, _value As Object

        Public Sub New(propertyName As String, operatorText As String, value As Object)
            _property = propertyName
            _operator = operatorText
            _value = value
        End Sub

        Friend Overrides Function ToSql(cmd As IDbCommand, type As Type) As String
            Dim member = type.GetProperty(_property)
            Return If(member Is Nothing, _property, Xpo.UnitOfWork.ColumnOf(member)) & " " & _operator & If(_operator = "IS NOT NULL", "", " " & Xpo.UnitOfWork.AddParameter(cmd, _value))
        End Function

    End Class

End Namespace
