Option Strict On
Option Explicit On

Imports System.ComponentModel
Imports System.Globalization
Imports Privarex.UI.Diagnostics

Namespace PropertyGrid

    ''' <summary>
    ''' One row of the property grid. A manual entry keeps its own value; an inspected entry reads
    ''' and writes the property of its source object. Edits convert the new value to the
    ''' property's type and fail, leaving the value as it was, when that is not possible.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOPropertyGridPropertyState

        ''' <summary>
        ''' Used when the given category is Nothing, whitespace or only control characters, because
        ''' Normalize returns the fallback in those cases; Category is therefore never empty when
        ''' the inspector sorts and groups by it.
        ''' </summary>
        Private Const DefaultCategory As String = "Misc"

        ''' <summary>
        ''' _source and _descriptor are both Nothing for a manual entry and both set for an
        ''' inspected one; every read and write branches on _descriptor alone.
        ''' </summary>
        Private ReadOnly _source As Object
        Private ReadOnly _descriptor As PropertyDescriptor
        ''' <summary>
        ''' Fixed at construction; it decides Kind and is the type every edit must convert to.
        ''' </summary>
        Private ReadOnly _valueType As Type
        ''' <summary>
        ''' The only store for a manual entry; for an inspected entry it is a cache that the Value
        ''' getter refreshes and falls back to when the getter throws.
        ''' </summary>
        Private _value As Object

        Private Sub New(category As String,
                        name As String,
                        displayName As String,
                        value As Object,
                        valueType As Type,
                        editable As Boolean,
                        source As Object,
                        descriptor As PropertyDescriptor)
            Me.Category = DRAVOLIOPropertyGridText.Normalize(category, DefaultCategory)
            Me.Name = DRAVOLIOPropertyGridText.Normalize(name, String.Empty)
            ' DisplayName falls back to the already normalized Name, so a blank display name shows
            ' the property name; a blank name leaves both empty.
            Me.DisplayName = DRAVOLIOPropertyGridText.Normalize(displayName, Me.Name)
            _value = value
            ' A missing type is treated as String, so the entry becomes Text and TrySetValueText
            ' takes the unparsed text path.
            _valueType = If(valueType, GetType(String))
            Me.IsEditable = editable
            _source = source
            _descriptor = descriptor
            ' Kind comes from the declared type, not the current value: a property typed Object
            ' holding 5 stays ObjectText.
            Me.Kind = ResolveKind(_valueType)
        End Sub

        ''' <summary>
        ''' An entry not tied to any object. A Nothing value is treated as text.
        ''' </summary>
        Friend Shared Function CreateManual(category As String, name As String, value As Object, editable As Boolean) As DRAVOLIOPropertyGridPropertyState
            ' A manual entry takes its type from the value's runtime type, so one created with 5
            ' is Int32 and Number, and later edits must convert to Int32; Name doubles as
            ' DisplayName.
            Return New DRAVOLIOPropertyGridPropertyState(category, name, name, value, If(value Is Nothing, GetType(String), value.GetType()), editable, Nothing, Nothing)
        End Function

        ''' <summary>
        ''' An entry that reads and writes descriptor's property on source.
        ''' </summary>
        Friend Shared Function CreateFromDescriptor(source As Object, descriptor As PropertyDescriptor) As DRAVOLIOPropertyGridPropertyState
            ' GetValue is called here without a catch, so a throwing getter aborts construction;
            ' Inspect catches that and drops the property.
            Return New DRAVOLIOPropertyGridPropertyState(descriptor.Category, descriptor.Name, descriptor.DisplayName,
                                                         descriptor.GetValue(source), descriptor.PropertyType,
                                                         Not descriptor.IsReadOnly, source, descriptor)
        End Function

        Friend ReadOnly Property Category As String
        Friend ReadOnly Property Name As String
        Friend ReadOnly Property DisplayName As String
        Friend ReadOnly Property IsEditable As Boolean
        Friend ReadOnly Property Kind As DRAVOLIOPropertyGridValueKind

        ''' <summary>
        ''' Short kind label shown beside the value, for example "Boolean" or "Number".
        ''' </summary>
        Friend ReadOnly Property KindName As String
            Get
                ' Also feeds the parse error in TrySetValueText, lower-cased, e.g. "'abc' is not a
                ' valid number value."
                Select Case Kind
                    Case DRAVOLIOPropertyGridValueKind.Text : Return "Text"
                    Case DRAVOLIOPropertyGridValueKind.BooleanValue : Return "Boolean"
                    Case DRAVOLIOPropertyGridValueKind.Number : Return "Number"
                    Case DRAVOLIOPropertyGridValueKind.EnumValue : Return "Enum"
                    Case DRAVOLIOPropertyGridValueKind.DateTimeText : Return "Date"
                    Case DRAVOLIOPropertyGridValueKind.ObjectText : Return "Object"
                    Case Else : Return String.Empty
                End Select
            End Get
        End Property

        ''' <summary>
        ''' An inspected entry reads its object each time; if the getter throws, the last known
        ''' value is returned.
        ''' </summary>
        Friend ReadOnly Property Value As Object
            Get
                If _descriptor IsNot Nothing Then
                    Try
                        ' Even a plain read overwrites the cache, so the fallback is the last
                        ' value read successfully.
                        _value = _descriptor.GetValue(_source)
                    Catch ex As Exception
                        DRAVOLIOExceptionSilencer.SwallowRecoverable(ex, "DRAVOLIOPropertyGridPropertyState.Value")
                    End Try
                End If

                Return _value
            End Get
        End Property

        ''' <summary>
        ''' The value as shown in the grid, formatted with the current culture.
        ''' </summary>
        Friend ReadOnly Property ValueText As String
            Get
                Dim current As Object = Value
                If current Is Nothing Then Return String.Empty
                ' "g" gives short date plus short time in the current culture.
                If TypeOf current Is DateTime Then Return DirectCast(current, DateTime).ToString("g", CultureInfo.CurrentCulture)

                Dim formattable As IFormattable = TryCast(current, IFormattable)
                ' A null format means the general format; 1234.5 shows as "1234,5" in a culture
                ' with a comma decimal separator.
                If formattable IsNot Nothing Then Return formattable.ToString(Nothing, CultureInfo.CurrentCulture)
                Return If(current.ToString(), String.Empty)
            End Get
        End Property

        Friend Function TrySetValue(newValue As Object) As DRAVOLIOPropertyGridEditResult
            ' Read through Value before any check, so every failure reports the live value as both
            ' OldValue and NewValue.
            Dim oldValue As Object = Value
            If Not IsEditable Then Return DRAVOLIOPropertyGridEditResult.Failed(oldValue, "The property is read-only.")

            Dim converted As Object = Nothing
            ' Conversion happens before any write, so a failed conversion leaves both the object
            ' and _value untouched.
            If Not TryConvert(newValue, converted) Then
                Return DRAVOLIOPropertyGridEditResult.Failed(oldValue, "The value does not fit the property type " & _valueType.Name & ".")
            End If

            If _descriptor IsNot Nothing Then
                Try
                    _descriptor.SetValue(_source, converted)
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowRecoverable(ex, "DRAVOLIOPropertyGridPropertyState.TrySetValue")
                    ' A throwing setter becomes a failure carrying the exception's message; _value
                    ' is not updated, so the cache keeps the old value.
                    Return DRAVOLIOPropertyGridEditResult.Failed(oldValue, ex.Message)
                End Try
            End If

            _value = converted
            ' NewValue is read back through Value, so for an inspected entry it is what the getter
            ' returns after the setter ran, which can differ from converted.
            Return DRAVOLIOPropertyGridEditResult.Succeeded(oldValue, Value)
        End Function

        ''' <summary>
        ''' Parses the text with the property type's converter in the current culture, then sets
        ''' it like TrySetValue.
        ''' </summary>
        Friend Function TrySetValueText(valueText As String) As DRAVOLIOPropertyGridEditResult
            Dim oldValue As Object = Value
            ' Checked before parsing so a read-only entry reports read-only rather than a parse
            ' error.
            If Not IsEditable Then Return DRAVOLIOPropertyGridEditResult.Failed(oldValue, "The property is read-only.")

            Dim text As String = If(valueText, String.Empty)
            ' String properties take the text untrimmed and unparsed, so "  a " keeps its spaces;
            ' every other type is trimmed before parsing.
            If _valueType Is GetType(String) Then Return TrySetValue(text)

            Dim parsed As Object
            Try
                ' The descriptor's converter is preferred, so a converter declared on the property
                ' applies; manual entries use the type's converter.
                Dim converter As TypeConverter = If(_descriptor IsNot Nothing, _descriptor.Converter, TypeDescriptor.GetConverter(_valueType))
                parsed = converter.ConvertFromString(Nothing, CultureInfo.CurrentCulture, text.Trim())
            Catch ex As Exception
                ' Any converter exception fails the edit; the message quotes the untrimmed text.
                Return DRAVOLIOPropertyGridEditResult.Failed(oldValue, "'" & text & "' is not a valid " & KindName.ToLowerInvariant() & " value.")
            End Try

            ' The parsed result is converted again by TryConvert, so a converter returning Nothing
            ' succeeds only for reference or Nullable types.
            Return TrySetValue(parsed)
        End Function

        Private Function TryConvert(value As Object, ByRef converted As Object) As Boolean
            converted = Nothing
            ' Nullable is unwrapped, so an Integer? property converts input to Integer.
            Dim target As Type = If(Nullable.GetUnderlyingType(_valueType), _valueType)

            If value Is Nothing Then
                ' Nothing fits reference types and Nullable(Of T) but is rejected for plain value
                ' types such as Integer or Boolean.
                Return Not _valueType.IsValueType OrElse Nullable.GetUnderlyingType(_valueType) IsNot Nothing
            End If

            ' Values already of the target type pass unchanged; for an Object-typed property every
            ' non-Nothing value ends here.
            If target.IsInstanceOfType(value) Then
                converted = value
                Return True
            End If

            Try
                If target.IsEnum Then
                    Dim text As String = TryCast(value, String)
                    ' Strings are parsed case-insensitively by name or numeric text; other values
                    ' go through ToObject.
                    converted = If(text IsNot Nothing, [Enum].Parse(target, text.Trim(), True), [Enum].ToObject(target, value))
                    ' Values outside the declared members fail unless the enum has FlagsAttribute:
                    ' 7 for an enum defining 0 to 2 is rejected.
                    Return [Enum].IsDefined(target, converted) OrElse target.IsDefined(GetType(FlagsAttribute), False)
                End If

                If TypeOf value Is IConvertible AndAlso GetType(IConvertible).IsAssignableFrom(target) Then
                    ' E.g. Double 3.7 to Int32 gives 4, while Int32 300 to Byte throws
                    ' OverflowException and fails below.
                    converted = Convert.ChangeType(value, target, CultureInfo.CurrentCulture)
                    Return True
                End If
            Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException OrElse
                                      TypeOf ex Is OverflowException OrElse TypeOf ex Is ArgumentException
                Return False
            End Try

            ' Values that are neither the target type, an enum input nor IConvertible on both
            ' sides are rejected.
            Return False
        End Function

        Private Shared Function ResolveKind(valueType As Type) As DRAVOLIOPropertyGridValueKind
            Dim t As Type = If(Nullable.GetUnderlyingType(valueType), valueType)
            ' Boolean is tested before the TypeCode switch because its TypeCode.Boolean would
            ' otherwise land in ObjectText.
            If t Is GetType(Boolean) Then Return DRAVOLIOPropertyGridValueKind.BooleanValue
            ' Enums are tested before the switch because an Int32-based enum has TypeCode.Int32
            ' and would otherwise be Number.
            If t.IsEnum Then Return DRAVOLIOPropertyGridValueKind.EnumValue
            If t Is GetType(String) OrElse t Is GetType(Char) Then Return DRAVOLIOPropertyGridValueKind.Text
            If t Is GetType(DateTime) Then Return DRAVOLIOPropertyGridValueKind.DateTimeText

            Select Case Type.GetTypeCode(t)
                Case TypeCode.Byte, TypeCode.SByte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32, TypeCode.UInt32,
                     TypeCode.Int64, TypeCode.UInt64, TypeCode.Single, TypeCode.Double, TypeCode.Decimal
                    Return DRAVOLIOPropertyGridValueKind.Number
                Case Else
                    ' Everything else, such as TimeSpan, Guid or nested objects, is shown as
                    ' ObjectText.
                    Return DRAVOLIOPropertyGridValueKind.ObjectText
            End Select
        End Function

    End Class

End Namespace
