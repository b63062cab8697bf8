' Small replacement for the xBIM IFC toolkit: IFC2X3 defined types (measures, labels), units and the GUID.
Imports Xbim.Common

Namespace Xbim.Ifc2x3.MeasureResource
    ' Defined types: Structures whose default value is the absent value ($); Value reads 0 or Nothing then.
    Public Structure IfcLabel : Implements IExpressValue
        Public ReadOnly Property Value As String
        Public ReadOnly Property HasValue As Boolean
        Public Sub New(v As String)
            Value = v : HasValue = v IsNot Nothing
        End Sub
        Public Function Raw() As Object Implements IExpressValue.Raw
            Return If(HasValue, CObj(Value), Nothing)
        End Function
        Public Overrides Function ToString() As String
            Return If(HasValue, Value.ToString(), "")
        End Function
        Public Shared Widening Operator CType(v As IfcLabel) As String
            Return v.Value
        End Operator
        Public Shared Widening Operator CType(v As String) As IfcLabel
            Return New IfcLabel(v)
        End Operator
    End Structure

    Public Structure IfcIdentifier : Implements IExpressValue
        Public ReadOnly Property Value As String
        Public ReadOnly Property HasValue As Boolean
        Public Sub New(v As String)
            Value = v : HasValue = v IsNot Nothing
        End Sub
        Public Function Raw() As Object Implements IExpressValue.Raw
            Return If(HasValue, CObj(Value), Nothing)
        End Function
        Public Overrides Function ToString() As String
            Return If(HasValue, Value.ToString(), "")
        End Function
        Public Shared Widening Operator CType(v As IfcIdentifier) As String
            Return v.Value
        End Operator
        Public Shared Widening Operator CType(v As String) As IfcIdentifier
            Return New IfcIdentifier(v)
        End Operator
    End Structure

    Public Structure IfcPositiveLengthMeasure : Implements IExpressValue
        Public ReadOnly Property Value As Double
        Public ReadOnly Property HasValue As Boolean
        Public Sub New(v As Double)
            Value = v : HasValue = True
        End Sub
        Public Function Raw() As Object Implements IExpressValue.Raw
            Return If(HasValue, CObj(Value), Nothing)
        End Function
        Public Overrides Function ToString() As String
            Return If(HasValue, Value.ToString(), "")
        End Function
        Public Shared Widening Operator CType(v As IfcPositiveLengthMeasure) As Double
            Return v.Value
        End Operator
        Public Shared Widening Operator CType(v As Double) As IfcPositiveLengthMeasure
            Return New IfcPositiveLengthMeasure(v)
        End Operator
    End Structure

    Public Structure IfcParameterValue : Implements IExpressValue
        Public ReadOnly Property Value As Double
        Public ReadOnly Property HasValue As Boolean
        Public Sub New(v As Double)
            Value = v : HasValue = True
        End Sub
        Public Function Raw() As Object Implements IExpressValue.Raw
            Return If(HasValue, CObj(Value), Nothing)
        End Function
        Public Overrides Function ToString() As String
            Return If(HasValue, Value.ToString(), "")
        End Function
        Public Shared Widening Operator CType(v As IfcParameterValue) As Double
            Return v.Value
        End Operator
        Public Shared Widening Operator CType(v As Double) As IfcParameterValue
            Return New IfcParameterValue(v)
        End Operator
    End Structure

    Public Enum IfcUnitEnum
        ABSORBEDDOSEUNIT
        AMOUNTOFSUBSTANCEUNIT
        AREAUNIT
        DOSEEQUIVALENTUNIT
        ELECTRICCAPACITANCEUNIT
        ELECTRICCHARGEUNIT
        ELECTRICCONDUCTANCEUNIT
        ELECTRICCURRENTUNIT
        ELECTRICRESISTANCEUNIT
        ELECTRICVOLTAGEUNIT
        ENERGYUNIT
        FORCEUNIT
        FREQUENCYUNIT
        ILLUMINANCEUNIT
        INDUCTANCEUNIT
        LENGTHUNIT
        LUMINOUSFLUXUNIT
        LUMINOUSINTENSITYUNIT
        MAGNETICFLUXDENSITYUNIT
        MAGNETICFLUXUNIT
        MASSUNIT
        PLANEANGLEUNIT
        POWERUNIT
        PRESSUREUNIT
        RADIOACTIVITYUNIT
        SOLIDANGLEUNIT
        THERMODYNAMICTEMPERATUREUNIT
        TIMEUNIT
        VOLUMEUNIT
        USERDEFINED
    End Enum

    Public Enum IfcSIPrefix
        EXA
        PETA
        TERA
        GIGA
        MEGA
        KILO
        HECTO
        DECA
        DECI
        CENTI
        MILLI
        MICRO
        NANO
        PICO
        FEMTO
        ATTO
    End Enum

    Public Enum IfcSIUnitName
        AMPERE
        BECQUEREL
        CANDELA
        COULOMB
        CUBIC_METRE
        DEGREE_CELSIUS
        FARAD
        GRAM
        GRAY
        HENRY
        HERTZ
        JOULE
        KELVIN
        LUMEN
        LUX
        METRE
        MOLE
        NEWTON
        OHM
        PASCAL
        RADIAN
        SECOND
        SIEMENS
        SIEVERT
        SQUARE_METRE
        STERADIAN
        TESLA
        VOLT
        WATT
        WEBER
    End Enum

    ''' <summary>IfcSIUnit (IfcNamedUnit: Dimensions is derived here and written as *).</summary>
    Public Class IfcSIUnit : Inherits StepEntity
        <Attr(1, True)> Public Property Dimensions As Object
        <Attr(2)> Public Property UnitType As IfcUnitEnum
        <Attr(3)> Public Property Prefix As IfcSIPrefix?
        <Attr(4)> Public Property Name As IfcSIUnitName
    End Class

    Public Class IfcUnitAssignment : Inherits StepEntity
        ''' <summary>
        ''' Units is a plain list of Object here, so it takes any value, whereas xBIM types this
        ''' attribute as an item set of IfcUnit.
        ''' </summary>
        <Attr(1)> Public Property Units As New List(Of Object)
    End Class
End Namespace

Namespace Xbim.Ifc2x3.UtilityResource
    Public Structure IfcGloballyUniqueId : Implements IExpressValue
        Public ReadOnly Property Value As String
        Public ReadOnly Property HasValue As Boolean
        Public Sub New(v As String)
            Value = v : HasValue = v IsNot Nothing
        End Sub
        Public Function Raw() As Object Implements IExpressValue.Raw
            Return If(HasValue, CObj(Value), Nothing)
        End Function
        Public Overrides Function ToString() As String
            Return If(HasValue, Value.ToString(), "")
        End Function
        Public Shared Widening Operator CType(v As IfcGloballyUniqueId) As String
            Return v.Value
        End Operator
        Public Shared Widening Operator CType(v As String) As IfcGloballyUniqueId
            Return New IfcGloballyUniqueId(v)
        End Operator
        Private Const Chars = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz_$"
        ''' <summary>A new GUID in the 22 character IFC encoding (2 bits, then 21 times 6 bits).</summary>
        Friend Shared Function NewId() As IfcGloballyUniqueId
            Dim b = Guid.NewGuid().ToByteArray(), s As New Text.StringBuilder
            s.Append(Chars(b(0) \ 64)).Append(Chars(b(0) Mod 64))
            For i = 1 To 15 Step 3
                Dim n = (CInt(b(i)) << 16) Or (CInt(b(i + 1)) << 8) Or b(i + 2)
                For k = 18 To 0 Step -6 : s.Append(Chars((n >> k) And 63)) : Next
            Next
            Return New IfcGloballyUniqueId(s.ToString())
        End Function
    End Structure
End Namespace
