' Stand-in for DevExpress.Data.Filtering (served by no registry here): the criteria that the
' practice code builds, turned into a parameterised SQL condition for the XPO stand-in.
Imports System.Text.RegularExpressions

Namespace DevExpress.Data.Filtering

    Public MustInherit Class CriteriaOperator

        ''' <summary>Reads the one form the code passes: [Not] IsNullOrEmpty(Property).</summary>
        Public Shared Function Parse(criteria As String) As CriteriaOperator
            ' Only [Not] IsNullOrEmpty(Name) is read here, and any other text throws
            ' NotSupportedException, unlike DevExpress, whose Parse reads its whole criteria
            ' language.
            Dim expression = criteria.Trim()
            If expression.StartsWith("Not ", StringComparison.OrdinalIgnoreCase) Then Return New UnaryOperator(Parse(expression.Substring(4)))
            Dim m = Regex.Match(expression, "^IsNullOrEmpty\((\w+)\)$", RegexOptions.IgnoreCase)
            If Not m.Success Then Throw New NotSupportedException("Criteria not supported: " & criteria)
            Return New FunctionOperator(m.Groups(1).Value)
        End Function

        Public Shared Operator And(left As CriteriaOperator, right As CriteriaOperator) As CriteriaOperator
            Return New GroupOperator("AND", left, right)
        End Operator

        Public Shared Operator Or(left As CriteriaOperator, right As CriteriaOperator) As CriteriaOperator
            Return New GroupOperator("OR", left, right)
        End Operator

        ''' <summary>The SQL condition; values are added to parameters and named @p0, @p1...</summary>
        Public MustOverride Function ToSql(parameters As List(Of Object)) As String

        Protected Shared Function Column(name As String) As String
            Return "`" & name & "`"
        End Function
    End Class

    Public Class OperandProperty
        Inherits CriteriaOperator

        Public ReadOnly Property PropertyName As String

        Public Sub New(propertyName As String)
            Me.PropertyName = propertyName
        End Sub

        Public Overrides Function ToSql(parameters As List(Of Object)) As String
            Return Column(PropertyName)
        End Function

        Public Shared Operator =(left As OperandProperty, right As Object) As CriteriaOperator
            Return New BinaryOperator(left, "=", right)
        End Operator
        Public Shared Operator <>(left As OperandProperty, right As Object) As CriteriaOperator
            Return New BinaryOperator(left, "<>", right)
        End Operator
        Public Shared Operator >=(left As OperandProperty, right As Object) As CriteriaOperator
            Return New BinaryOperator(left, ">=", right)
        End Operator
        Public Shared Operator <=(left As OperandProperty, right As Object) As CriteriaOperator
            Return New BinaryOperator(left, "<=", right)
        End Operator
        Public Shared Operator <(left As OperandProperty, right As Object) As CriteriaOperator
            Return New BinaryOperator(left, "<", right)
        End Operator
        Public Shared Operator >(left As OperandProperty, right As Object) As CriteriaOperator
            Return New BinaryOperator(left, ">", right)
        End Operator
    End Class

    Public Class BinaryOperator
        Inherits CriteriaOperator

        Private ReadOnly _left As OperandProperty
        Private ReadOnly _operator As String
        Private ReadOnly _value As Object

        Public Sub New(left As OperandProperty, op As String, value As Object)
            _left = left
            _operator = op
            _value = value
        End Sub

        Public Overrides Function ToSql(parameters As List(Of Object)) As String
            parameters.Add(_value)
            Return $"{_left.ToSql(parameters)} {_operator} @p{parameters.Count - 1}"
        End Function
    End Class

    Public Class GroupOperator
        Inherits CriteriaOperator

        Private ReadOnly _operator As String
        Private ReadOnly _left As CriteriaOperator
        Private ReadOnly _right As CriteriaOperator

        Public Sub New(op As String, left As CriteriaOperator, right As CriteriaOperator)
            _operator = op
            _left = left
            _right = right
        End Sub

        Public Overrides Function ToSql(parameters As List(Of Object)) As String
            Return $"({_left.ToSql(parameters)}) {_operator} ({_right.ToSql(parameters)})"
        End Function
    End Class

    Public Class UnaryOperator
        Inherits CriteriaOperator

        Private ReadOnly _operand As CriteriaOperator

        Public Sub New(operand As CriteriaOperator)
            _operand = operand
        End Sub

        Public Overrides Function ToSql(parameters As List(Of Object)) As String
            Return $"NOT ({_operand.ToSql(parameters)})"
        End Function
    End Class

    ''' <summary>IsNullOrEmpty(Property).</summary>
    Public Class FunctionOperator
        Inherits CriteriaOperator

        Private ReadOnly _propertyName As String

        ''' <summary>
        ''' This stub's FunctionOperator takes a bare property name and always renders
        ''' IsNullOrEmpty, while DevExpress's takes a function type and its operands.
        ''' </summary>
        Public Sub New(propertyName As String)
            _propertyName = propertyName
        End Sub

        Public Overrides Function ToSql(parameters As List(Of Object)) As String
            Return $"({Column(_propertyName)} IS NULL OR {Column(_propertyName)} = '')"
        End Function
    End Class

End Namespace
