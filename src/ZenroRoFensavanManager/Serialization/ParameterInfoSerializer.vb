' Converts ParameterInfo values to and from XML elements whose root name marks the variant: Air,
' Click or Digital. Serialize hands one builder per variant to ParameterInfo.Match. Deserialize
' picks the matching reader by the root's local name, so every child name written on one side must
' be read with the same spelling on the other. Numbers are written as invariant-culture text and
' read back with the ...Invariant extension parsers, so the XML does not depend on the machine's
' regional settings.
Imports System.Globalization
Imports System.Xml.Linq
Imports ZenroRo.Fensavan.Manager.Extensions

Namespace Serialization
Friend Module ParameterInfoSerializer

    ''' <summary>
    ''' Serializes the parameter to an XElement
    ''' </summary>
    Public Function Serialize(parameter As ParameterInfo) As XElement
        ' Nothing is rejected before Match is reached; Match receives one builder per variant, in
        ' the order Air, Click, Digital, and its result is returned as is.
        If parameter Is Nothing Then
            Throw New ArgumentNullException("parameter")
        End If

        Return parameter.Match(
            Function(a) As XElement
                ' Air is the only variant with nested groups. The five timers sit under Timers and
                ' the four thresholds under Thresholds, while Batch, CountDirection and Total are
                ' direct children, which is the shape Deserialize reads.
                Dim e As New XElement("Air")
                With e
                    ' Each value is written as invariant text, so for example a TimerMin of 1500
                    ' becomes <Min>1500</Min> with no group separator on any locale.
                    .Add(New XElement("Timers",
                                      New XElement("Min", a.TimerMin.ToString(CultureInfo.InvariantCulture)),
                                      New XElement("Max", a.TimerMax.ToString(CultureInfo.InvariantCulture)),
                                      New XElement("Pulse", a.TimerPulse.ToString(CultureInfo.InvariantCulture)),
                                      New XElement("Bump", a.TimerBump.ToString(CultureInfo.InvariantCulture)),
                                      New XElement("Clutch", a.TimerClutch.ToString(CultureInfo.InvariantCulture))))
                    .Add(New XElement("Thresholds",
                                      New XElement("T1", a.Threshold1.ToString(CultureInfo.InvariantCulture)),
                                      New XElement("T2", a.Threshold2.ToString(CultureInfo.InvariantCulture)),
                                      New XElement("T3", a.Threshold3.ToString(CultureInfo.InvariantCulture)),
                                      New XElement("T4", a.Threshold4.ToString(CultureInfo.InvariantCulture))))
                    .Add(New XElement("Batch", a.Batch.ToString(CultureInfo.InvariantCulture)))
                    .Add(New XElement("CountDirection", a.CountDirection.ToString(CultureInfo.InvariantCulture)))
                    .Add(New XElement("Total", a.Total.ToString(CultureInfo.InvariantCulture)))
                End With
                Return e
            End Function,
            Function(c) As XElement
                Dim e As New XElement("Click")
                With e
                    .Add(New XElement("Batch", c.Batch.ToString(CultureInfo.InvariantCulture)))
                    ' Kind is passed as an object rather than as formatted text, so XElement
                    ' stores its ToString form, which for an enumeration is the member name;
                    ' Deserialize reads it with ParseEnum(Of ToolKind).
                    .Add(New XElement("Kind", c.Kind))
                    .Add(New XElement("TBB", c.TBB.ToString(CultureInfo.InvariantCulture)))
                    .Add(New XElement("TBC", c.TBC.ToString(CultureInfo.InvariantCulture)))
                    .Add(New XElement("TimerMax", c.TimerMax.ToString(CultureInfo.InvariantCulture)))
                    .Add(New XElement("TimerMin", c.TimerMin.ToString(CultureInfo.InvariantCulture)))
                End With
                Return e
            End Function,
            Function(d) As XElement
                Dim e As New XElement("Digital")
                With e
                    ' The XML name differs from the property here (AutoClear for AutoClearTime),
                    ' as Direction does for TorqueDirection below. Deserialize uses the same short
                    ' names, so a rename must change both places.
                    .Add(New XElement("AutoClear", d.AutoClearTime.ToString(CultureInfo.InvariantCulture)))
                    .Add(New XElement("Batch", d.Batch.ToString(CultureInfo.InvariantCulture)))
                    ' HeadLength, MaxTorque and MinTorque are read back as Single. Invariant
                    ' formatting keeps the decimal point, so 2.5 stays 2.5 rather than becoming
                    ' 2,5 on a comma-decimal locale.
                    .Add(New XElement("HeadLength", d.HeadLength.ToString(CultureInfo.InvariantCulture)))
                    .Add(New XElement("MaxAngle", d.MaxAngle.ToString(CultureInfo.InvariantCulture)))
                    .Add(New XElement("MaxTorque", d.MaxTorque.ToString(CultureInfo.InvariantCulture)))
                    .Add(New XElement("MinAngle", d.MinAngle.ToString(CultureInfo.InvariantCulture)))
                    .Add(New XElement("MinTorque", d.MinTorque.ToString(CultureInfo.InvariantCulture)))
                    ' Mode, Range, Direction and Units are enumerations added as objects, so they
                    ' are stored under their member names.
                    .Add(New XElement("Mode", d.Mode))
                    .Add(New XElement("Range", d.Range))
                    .Add(New XElement("TBB", d.TBB.ToString(CultureInfo.InvariantCulture)))
                    .Add(New XElement("TBC", d.TBC.ToString(CultureInfo.InvariantCulture)))
                    .Add(New XElement("Direction", d.TorqueDirection))
                    .Add(New XElement("Units", d.Units))
                End With
                Return e
            End Function)
    End Function

    ''' <summary>
    ''' Rebuilds a ParameterInfo from an element made by Serialize. The root's local name is
    ''' compared ordinally, so the match is case-sensitive and any XML namespace on the element is
    ''' ignored.
    ''' </summary>
    Public Function Deserialize(element As XElement) As ParameterInfo
        If element Is Nothing Then
            Throw New ArgumentNullException("element")
        End If

        If String.Equals(element.Name.LocalName, "Click", StringComparison.Ordinal) Then
            ' Click fields are read with their model widths: Batch, TimerMax and TimerMin as
            ' bytes, and TBB and TBC as 16-bit values. Click timers are therefore 8-bit, whereas
            ' the Air timers are 16-bit.
            Return New ParameterInfo.Click With {
                .Batch = element.ParseByteInvariant("Batch"),
                .Kind = element.ParseEnum(Of ToolKind)("Kind"),
                .TBB = element.ParseUInt16Invariant("TBB"),
                .TBC = element.ParseUInt16Invariant("TBC"),
                .TimerMax = element.ParseByteInvariant("TimerMax"),
                .TimerMin = element.ParseByteInvariant("TimerMin")}
        ElseIf String.Equals(element.Name.LocalName, "Air", StringComparison.Ordinal) Then
            Dim a As New ParameterInfo.Air
            ' The variable e is reused: first it holds the Timers child, then the Thresholds
            ' child, and each value is read by child name relative to that group.
            Dim e = element.Element("Timers")
            a.TimerMin = e.ParseUInt16Invariant("Min")
            a.TimerMax = e.ParseUInt16Invariant("Max")
            a.TimerPulse = e.ParseUInt16Invariant("Pulse")
            a.TimerBump = e.ParseUInt16Invariant("Bump")
            a.TimerClutch = e.ParseUInt16Invariant("Clutch")

            e = element.Element("Thresholds")
            a.Threshold1 = e.ParseByteInvariant("T1")
            a.Threshold2 = e.ParseByteInvariant("T2")
            a.Threshold3 = e.ParseByteInvariant("T3")
            a.Threshold4 = e.ParseByteInvariant("T4")

            ' The remaining Air fields are read from the root element, not from either group.
            a.Batch = element.ParseByteInvariant("Batch")
            a.CountDirection = element.ParseByteInvariant("CountDirection")
            a.Total = element.ParseUInt16Invariant("Total")
            Return a
        ElseIf String.Equals(element.Name.LocalName, "Digital", StringComparison.Ordinal) Then
            ' Each property is read from the child written by Serialize, including the shortened
            ' AutoClear and Direction names.
            Return New ParameterInfo.Digital With {
               .AutoClearTime = element.ParseByteInvariant("AutoClear"),
               .Batch = element.ParseByteInvariant("Batch"),
               .HeadLength = element.ParseSingleInvariant("HeadLength"),
               .MaxAngle = element.ParseUInt32Invariant("MaxAngle"),
               .MaxTorque = element.ParseSingleInvariant("MaxTorque"),
               .MinAngle = element.ParseUInt32Invariant("MinAngle"),
               .MinTorque = element.ParseSingleInvariant("MinTorque"),
               .Mode = element.ParseEnum(Of ExactaMode)("Mode"),
               .Range = element.ParseEnum(Of ExactaRange)("Range"),
               .TBB = element.ParseUInt16Invariant("TBB"),
               .TBC = element.ParseUInt16Invariant("TBC"),
               .TorqueDirection = element.ParseEnum(Of TorqueDirection)("Direction"),
               .Units = element.ParseEnum(Of ExactaUnit)("Units")
           }
        End If
        ' Reached only when the root name is none of Click, Air or Digital.
        Throw New ArgumentException("Invalid element parameter type", "element")
    End Function

End Module

End Namespace
