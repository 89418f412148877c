' Stand-in for the Revit API (RevitAPI.dll): parameters, definitions and units.
' Lengths are held in feet and angles in radians, as in Revit; value strings use feet and inches and degrees.
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Text.RegularExpressions

Namespace Autodesk.Revit.DB

    Public Class Parameter
        Friend _element As Element
        Friend _id As Integer
        Friend _definition As Definition
        Friend _storage As StorageType
        Friend _value As Object
        Friend _readOnly As Boolean

        Friend Sub New(elem As Element, id As Integer, def As Definition, storage As StorageType)
            _element = elem
            _id = id
            _definition = def
            _storage = storage
        End Sub

        Friend Function MemberwiseCopy() As Object
            Return MemberwiseClone()
        End Function

        Public ReadOnly Property Definition As Definition
            Get
                Return _definition
            End Get
        End Property

        Public ReadOnly Property StorageType As StorageType
            Get
                Return _storage
            End Get
        End Property

        Public Property IsReadOnly As Boolean
            Get
                Return _readOnly
            End Get
            Set(value As Boolean)
                _readOnly = value
            End Set
        End Property

        Public ReadOnly Property HasValue As Boolean
            Get
                Return _value IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property Id As ElementId
            Get
                Return New ElementId(_id)
            End Get
        End Property

        Public ReadOnly Property Element As Element
            Get
                Return _element
            End Get
        End Property

        Public Function AsString() As String
            If _storage <> StorageType.String Then Return Nothing
            Return CStr(_value)
        End Function

        Public Function AsInteger() As Integer
            If _storage <> StorageType.Integer OrElse _value Is Nothing Then Return 0
            Return CInt(_value)
        End Function

        Public Function AsDouble() As Double
            If _storage <> StorageType.Double OrElse _value Is Nothing Then Return 0
            Return CDbl(_value)
        End Function

        Public Function AsElementId() As ElementId
            If _storage <> StorageType.ElementId OrElse _value Is Nothing Then Return ElementId.InvalidElementId
            Return DirectCast(_value, ElementId)
        End Function

        Public Function AsValueString() As String
            Select Case _storage
                Case StorageType.Double
                    Return UnitFormatUtils.FormatValue(_definition.GetDataType(), AsDouble())
                Case StorageType.ElementId
                    Dim e = If(_element Is Nothing, Nothing, _element.Document.GetElement(AsElementId()))
                    Return If(e Is Nothing, "", e.Name)
                Case StorageType.Integer
                    If _definition.GetDataType() = SpecTypeId.Boolean.YesNo Then Return If(AsInteger() <> 0, "Yes", "No")
                    Return AsInteger().ToString(CultureInfo.InvariantCulture)
                Case Else
                    Return AsString()
            End Select
        End Function

        Private Function Store(storage As StorageType, value As Object) As Boolean
            If _readOnly OrElse _storage <> storage Then Return False
            _value = value
            If _element IsNot Nothing Then _element.OnParameterSet(Me)
            Return True
        End Function

        ''' <summary>
        ''' Revit throws when a parameter is set while no transaction is open. This stub's Set
        ''' overloads go through Store, which changes the value and notifies the element whatever
        ''' the document's transaction state, so code that forgets its transaction still works here.
        ''' </summary>
        Public Function [Set](value As String) As Boolean
            Return Store(StorageType.String, value)
        End Function

        Public Function [Set](value As Integer) As Boolean
            Return Store(StorageType.Integer, value)
        End Function

        Public Function [Set](value As Double) As Boolean
            Return Store(StorageType.Double, value)
        End Function

        Public Function [Set](value As ElementId) As Boolean
            Return Store(StorageType.ElementId, value)
        End Function

        ''' <summary>
        ''' Revit reads the text in the document's display units. This stub always parses lengths as
        ''' feet and inches, with a bare number taken as feet, and angles as degrees, whatever units
        ''' the document uses.
        ''' </summary>
        Public Function SetValueString(text As String) As Boolean
            Dim parsed As Double
            Select Case _storage
                Case StorageType.Double
                    If Not UnitFormatUtils.TryParseValue(_definition.GetDataType(), text, parsed) Then Return False
                    Return [Set](parsed)
                Case StorageType.Integer
                    If Not Double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, parsed) Then Return False
                    Return [Set](CInt(parsed))
                Case StorageType.String
                    Return [Set](text)
            End Select
            Return False
        End Function
    End Class

    Public MustInherit Class Definition
        Friend _name As String
        Friend _spec As ForgeTypeId

        Public ReadOnly Property Name As String
            Get
                Return _name
            End Get
        End Property

        Public Function GetDataType() As ForgeTypeId
            Return If(_spec, New ForgeTypeId(""))
        End Function
    End Class

    Public Class InternalDefinition
        Inherits Definition

        Public Sub New(name As String, Optional spec As ForgeTypeId = Nothing)
            _name = name
            _spec = spec
        End Sub
    End Class

    Public Class ExternalDefinition
        Inherits Definition

        Public Sub New(name As String, guid As Guid, Optional spec As ForgeTypeId = Nothing)
            _name = name
            _spec = spec
            Me.GUID = guid
        End Sub

        Public ReadOnly Property GUID As Guid
    End Class

    Public Class ForgeTypeId
        Public Sub New(typeId As String)
            Me.TypeId = typeId
        End Sub

        Public ReadOnly Property TypeId As String

        Public Shared Operator =(a As ForgeTypeId, b As ForgeTypeId) As Boolean
            If a Is Nothing OrElse b Is Nothing Then Return a Is b
            Return a.TypeId = b.TypeId
        End Operator

        Public Shared Operator <>(a As ForgeTypeId, b As ForgeTypeId) As Boolean
            Return Not a = b
        End Operator

        Public Overrides Function Equals(obj As Object) As Boolean
            Dim other = TryCast(obj, ForgeTypeId)
            Return other IsNot Nothing AndAlso other.TypeId = TypeId
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return If(TypeId, "").GetHashCode()
        End Function

        Public Overrides Function ToString() As String
            Return TypeId
        End Function
    End Class

    Public Class SpecTypeId
        Public Shared ReadOnly Property Length As New ForgeTypeId("autodesk.spec.aec:length-2.0.0")
        Public Shared ReadOnly Property Angle As New ForgeTypeId("autodesk.spec.aec:angle-2.0.0")

        Public Class [Boolean]
            Public Shared ReadOnly Property YesNo As New ForgeTypeId("autodesk.spec:bool-1.0.0")
        End Class
    End Class

    Public Class UnitTypeId
        Public Shared ReadOnly Property Inches As New ForgeTypeId("autodesk.unit.unit:inches-1.0.1")
        Public Shared ReadOnly Property Millimeters As New ForgeTypeId("autodesk.unit.unit:millimeters-1.0.1")
        Public Shared ReadOnly Property Degrees As New ForgeTypeId("autodesk.unit.unit:degrees-1.0.1")
    End Class

    Public NotInheritable Class UnitUtils
        ''' <summary>Factor from the unit to Revit's internal unit (feet, radians).</summary>
        Friend Shared Function ToInternalFactor(unit As ForgeTypeId) As Double
            If unit Is Nothing Then Return 1
            If unit = UnitTypeId.Inches Then Return 1 / 12.0
            If unit = UnitTypeId.Millimeters Then Return 1 / 304.8
            If unit = UnitTypeId.Degrees Then Return Math.PI / 180
            Return 1
        End Function

    End Class

    ''' <summary>The document's display units: feet and inches for lengths, degrees for angles.</summary>
    Public Class Units
    End Class

    Public NotInheritable Class UnitFormatUtils
        Public Shared Function Format(units As Units, spec As ForgeTypeId, value As Double, forEditing As Boolean) As String
            ' Revit formats with the format options of the units argument and lets forEditing
            ' change the output. This stub ignores both: through FormatValue it always gives feet
            ' and inches rounded to 1/256 inch for lengths, degrees for angles, and up to three
            ' decimals otherwise.
            Return FormatValue(spec, value)
        End Function

        Friend Shared Function FormatValue(spec As ForgeTypeId, value As Double) As String
            If spec = SpecTypeId.Length Then
                Dim totalInches = Math.Round(Math.Abs(value) * 12 * 256) / 256
                Dim feet = Math.Floor(totalInches / 12)
                Dim inches = totalInches - feet * 12
                Return If(value < 0, "-", "") & feet.ToString(CultureInfo.InvariantCulture) & "' - " & inches.ToString("0.###", CultureInfo.InvariantCulture) & """"
            End If
            If spec = SpecTypeId.Angle Then Return (value * 180 / Math.PI).ToString("0.###", CultureInfo.InvariantCulture) & "°"
            Return value.ToString("0.###", CultureInfo.InvariantCulture)
        End Function

        ''' <summary>Parses 12, 12', 3", 1' 6", 1'-6" for lengths (a bare number is feet) and degrees for angles.</summary>
        Friend Shared Function TryParseValue(spec As ForgeTypeId, text As String, ByRef value As Double) As Boolean
            Dim t = If(text, "").Trim()
            If spec = SpecTypeId.Length Then
                Dim m = Regex.Match(t, "^(-)?\s*(?:(\d+(?:\.\d+)?)\s*')?\s*-?\s*(?:(\d+(?:\.\d+)?)\s*""?)?$")
                If Not m.Success OrElse t = "" OrElse t = "-" Then Return False
                Dim feet = If(m.Groups(2).Success, Double.Parse(m.Groups(2).Value, CultureInfo.InvariantCulture), 0)
                Dim inches = If(m.Groups(3).Success, Double.Parse(m.Groups(3).Value, CultureInfo.InvariantCulture), 0)
                If m.Groups(3).Success AndAlso Not m.Groups(2).Success AndAlso Not t.EndsWith("""") Then
                    feet = inches
                    inches = 0
                End If
                value = (feet + inches / 12) * If(m.Groups(1).Success, -1, 1)
                Return True
            End If
            If spec = SpecTypeId.Angle Then
                If Not Double.TryParse(t.TrimEnd("°"c), NumberStyles.Float, CultureInfo.InvariantCulture, value) Then Return False
                value = value * Math.PI / 180
                Return True
            End If
            Return Double.TryParse(t, NumberStyles.Float, CultureInfo.InvariantCulture, value)
        End Function
    End Class

End Namespace
