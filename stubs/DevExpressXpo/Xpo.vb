' Stand-in for DevExpress XPO (served by no registry here): persistent objects loaded from and
' written back to the database connection that XpoDefault.DataLayer holds. A class maps to the
' table of its name, its writable properties to the columns of theirs; a property whose type is
' a persistent class holds the key of the row it names.
Imports System.Reflection
Imports DevExpress.Data.Filtering

Namespace DevExpress.Xpo

    Public Class SimpleDataLayer
        Public ReadOnly Property Connection As IDbConnection

        ''' <summary>
        ''' Here the data layer wraps an IDbConnection directly, while DevExpress's SimpleDataLayer
        ''' is built over an IDataStore.
        ''' </summary>
        Public Sub New(connection As IDbConnection)
            Me.Connection = connection
        End Sub
    End Class

    Public NotInheritable Class XpoDefault
        Public Shared Property DataLayer As SimpleDataLayer
    End Class

    <AttributeUsage(AttributeTargets.Property)>
    Public Class KeyAttribute
        Inherits Attribute
    End Class

    ''' <summary>Joins a collection property to the reference property of its child class.</summary>
    <AttributeUsage(AttributeTargets.Property)>
    Public Class AssociationAttribute
        Inherits Attribute

        Public ReadOnly Property Name As String

        Public Sub New(name As String)
            Me.Name = name
        End Sub
    End Class

    Public MustInherit Class XPLiteObject
        Public ReadOnly Property Session As Session
        Friend Loaded As New Dictionary(Of String, Object)
        Private ReadOnly _collections As New Dictionary(Of String, Object)

        Public Sub New(session As Session)
            Me.Session = session
        End Sub

        ''' <summary>The child rows whose associated reference names this object, loaded once.</summary>
        Protected Function GetCollection(Of T)(propertyName As String) As XPCollection(Of T)
            If Not _collections.ContainsKey(propertyName) Then
                Dim association = [GetType]().GetProperty(propertyName).GetCustomAttribute(Of AssociationAttribute)().Name
                Dim reference = GetType(T).GetProperties().First(Function(p) p.GetCustomAttribute(Of AssociationAttribute)()?.Name = association)
                _collections(propertyName) = New XPCollection(Of T)(Session, New OperandProperty(reference.Name) = Me)
            End If
            Return _collections(propertyName)
        End Function

        Friend Shared Function Columns(type As Type) As PropertyInfo()
            Return type.GetProperties().Where(Function(p) p.CanWrite AndAlso p.GetIndexParameters().Length = 0).ToArray()
        End Function

        Friend Shared Function KeyProperty(type As Type) As PropertyInfo
            Return type.GetProperties().First(Function(p) p.GetCustomAttribute(Of KeyAttribute)() IsNot Nothing)
        End Function

        Friend Function KeyValue() As Object
            Return KeyProperty([GetType]()).GetValue(Me)
        End Function
    End Class

    ''' <summary>Keeps one object per key, as loaded from the database.</summary>
    Public Class Session
        Private ReadOnly _dataLayer As SimpleDataLayer
        Private ReadOnly _objects As New Dictionary(Of String, XPLiteObject)(StringComparer.OrdinalIgnoreCase)

        Public Sub New(dataLayer As SimpleDataLayer)
            _dataLayer = dataLayer
        End Sub

        Public Function GetObjectByKey(Of T)(key As Object) As T
            Return GetObjectByKey(GetType(T), key)
        End Function

        Public Function GetObjectByKey(type As Type, key As Object) As Object
            Dim cached As XPLiteObject = Nothing
            If _objects.TryGetValue(Identity(type, key), cached) Then Return cached
            Return Load(type, New OperandProperty(XPLiteObject.KeyProperty(type).Name) = key).FirstOrDefault()
        End Function

        Friend Function Load(type As Type, criteria As CriteriaOperator) As List(Of Object)
            Dim parameters As New List(Of Object)
            Dim sql = $"SELECT * FROM `{type.Name}`"
            If criteria IsNot Nothing Then sql &= " WHERE " & criteria.ToSql(parameters)
            sql &= $" ORDER BY `{XPLiteObject.KeyProperty(type).Name}`"
            Dim rows As New List(Of Dictionary(Of String, Object))
            Using command = CreateCommand(sql, parameters), reader = command.ExecuteReader()
                While reader.Read()
                    Dim row As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                    For i As Integer = 0 To reader.FieldCount - 1
                        row(reader.GetName(i)) = reader.GetValue(i)
                    Next
                    rows.Add(row)
                End While
            End Using
            Return rows.Select(Function(row) Materialize(type, row)).ToList()
        End Function

        Private Shared Function Identity(type As Type, key As Object) As String
            Return type.FullName & "|" & key.ToString()
        End Function

        Private Function Materialize(type As Type, row As Dictionary(Of String, Object)) As Object
            Dim id = Identity(type, row(XPLiteObject.KeyProperty(type).Name))
            If _objects.ContainsKey(id) Then Return _objects(id)
            Dim obj As XPLiteObject = Activator.CreateInstance(type, Me)
            _objects(id) = obj
            For Each p In XPLiteObject.Columns(type)
                If Not row.ContainsKey(p.Name) OrElse IsDBNull(row(p.Name)) Then Continue For
                Dim value = row(p.Name)
                If GetType(XPLiteObject).IsAssignableFrom(p.PropertyType) Then
                    value = GetObjectByKey(p.PropertyType, value)
                ElseIf p.PropertyType Is GetType(Guid) Then
                    value = If(TypeOf value Is Guid, value, New Guid(value.ToString()))
                Else
                    value = Convert.ChangeType(value, If(Nullable.GetUnderlyingType(p.PropertyType), p.PropertyType))
                End If
                p.SetValue(obj, value)
            Next
            Remember(obj)
            Return obj
        End Function

        Private Shared Sub Remember(obj As XPLiteObject)
            obj.Loaded = XPLiteObject.Columns(obj.GetType()).ToDictionary(Function(p) p.Name, Function(p) p.GetValue(obj))
        End Sub

        ''' <summary>Writes back, with parameters, the values changed since they were loaded.</summary>
        Protected Sub Save()
            For Each obj In _objects.Values
                Dim type = obj.GetType()
                Dim changed = XPLiteObject.Columns(type).Where(Function(p) Not Equals(p.GetValue(obj), obj.Loaded(p.Name))).ToList()
                If changed.Count = 0 Then Continue For
                Dim parameters As New List(Of Object)
                Dim assignments = changed.Select(Function(p)
                                                     parameters.Add(p.GetValue(obj))
                                                     Return $"`{p.Name}` = @p{parameters.Count - 1}"
                                                 End Function).ToList()
                parameters.Add(obj.KeyValue())
                Dim sql = $"UPDATE `{type.Name}` SET {String.Join(", ", assignments)} WHERE `{XPLiteObject.KeyProperty(type).Name}` = @p{parameters.Count - 1}"
                Using command = CreateCommand(sql, parameters)
                    command.ExecuteNonQuery()
                End Using
                Remember(obj)
            Next
        End Sub

        Private Shared Function ColumnValue(value As Object) As Object
            If TypeOf value Is XPLiteObject Then Return DirectCast(value, XPLiteObject).KeyValue()
            Return If(value, DBNull.Value)
        End Function

        Private Function CreateCommand(sql As String, parameters As List(Of Object)) As IDbCommand
            Dim connection = _dataLayer.Connection
            If connection.State <> ConnectionState.Open Then connection.Open()
            Dim command = connection.CreateCommand()
            command.CommandText = sql
            For i As Integer = 0 To parameters.Count - 1
                Dim parameter = command.CreateParameter()
                parameter.ParameterName = "@p" & i
                parameter.Value = ColumnValue(parameters(i))
                command.Parameters.Add(parameter)
            Next
            Return command
        End Function
    End Class

    Public Class UnitOfWork
        Inherits Session

        Public Sub New(dataLayer As SimpleDataLayer)
            MyBase.New(dataLayer)
        End Sub

        Public Sub CommitChanges()
            ' Committing here only UPDATEs the changed columns of objects the session has loaded,
            ' while XPO's UnitOfWork also inserts new objects and deletes those marked deleted.
            Save()
        End Sub
    End Class

    Public Class XPCollection(Of T)
        Implements IEnumerable(Of T)

        Private ReadOnly _items As List(Of T)

        Public Sub New(session As Session)
            Me.New(session, Nothing)
        End Sub

        Public Sub New(session As Session, criteria As CriteriaOperator)
            ' The query runs as soon as the collection is built, unlike XPO's XPCollection, which
            ' loads on first access.
            _items = session.Load(GetType(T), criteria).Cast(Of T)().ToList()
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As T
            Get
                Return _items(index)
            End Get
        End Property

        Public Function [Object](index As Integer) As T
            Return _items(index)
        End Function

        ''' <summary>The member whose key is the one given, or Nothing.</summary>
        Public Function Lookup(key As Object) As T
            Return _items.FirstOrDefault(Function(o) String.Equals(CType(CObj(o), XPLiteObject).KeyValue().ToString(), key.ToString(), StringComparison.OrdinalIgnoreCase))
        End Function

        Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
            Return _items.GetEnumerator()
        End Function

        Private Function GetEnumeratorUntyped() As Collections.IEnumerator Implements Collections.IEnumerable.GetEnumerator
            Return _items.GetEnumerator()
        End Function
    End Class

End Namespace
