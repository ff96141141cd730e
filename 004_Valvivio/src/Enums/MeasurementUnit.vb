' Lists units of measure numbered by position from 0, each with a resource key in EnumResource.
' Inches is what an unassigned field holds, and AThous is last, at 5.
Imports Valvivio.Enums.EnumExtensions

Namespace Enums
    Public Enum MeasurementUnit
        <LocalizedDescription("Inches", GetType(My.Resources.EnumResource))> Inches
        <LocalizedDescription("Millimeters", GetType(My.Resources.EnumResource))> Millimeters
        <LocalizedDescription("Centimeters", GetType(My.Resources.EnumResource))> Centimeters
        <LocalizedDescription("Pixels", GetType(My.Resources.EnumResource))> Pixels
        <LocalizedDescription("ThousandthInches", GetType(My.Resources.EnumResource))> ThousandthInches
        <LocalizedDescription("AThous", GetType(My.Resources.EnumResource))> AThous
    End Enum
End Namespace
