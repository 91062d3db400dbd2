' Declares the COM-visible worksheet functions that build, convert and split option codes;
' inheriting IDTExtensibility2 obliges any implementer to also handle the COM add-in connection
' callbacks.
Option Explicit On
Option Strict On

Imports System.Runtime.InteropServices

Namespace SaveToDB
    ''' <summary>
    ''' Funciones de Excel del addIn
    ''' </summary>
    <ComVisible(True)> <Guid("CF0170F1-310E-421F-87DF-C177753EEDD7")> _
    Public Interface IXLFunctions

        Inherits Extensibility.IDTExtensibility2

        ' ************************************************
        ' Códigos de opción
        Function OptionCodeFromTOS(ByVal OptionCode As Object) As Object
        Function OptionCodeToTOS(ByVal OptionCode As Object) As Object
        ''' <summary>
        ''' Takes the same four parts as OptionCode; Object types let cells pass values of any type.
        ''' </summary>
        Function OptionCodeTOS(ByVal Symbol As Object, ByVal ExpDate As Object, ByVal OptionType As Object, ByVal Strike As Object) As Object
        Function OptionCode(ByVal Symbol As Object, ByVal ExpDate As Object, ByVal OptionType As Object, ByVal Strike As Object) As Object
        ''' <summary>
        ''' These extractors take the code as String, whereas the converters above accept Object.
        ''' </summary>
        Function OptionSymbol(ByVal OptionCode As String) As Object
        Function OptionStockSymbol(ByVal OptionCode As String) As Object
        Function OptionExpDate(ByVal OptionCode As String) As Object
        Function OptionType(ByVal OptionCode As String) As Object
        Function OptionStrike(ByVal OptionCode As String) As Object

    End Interface

    Friend Delegate Sub UpdateRibbonDelegate()

End Namespace
