Imports System

#Region "Touch/Arrow keys"
''' <summary>
''' Touch input event
''' </summary>
''' <remarks></remarks>
Public Enum PointerAction As Byte
    ''' <summary>
    ''' Touches a point on screen (Up Arrow?)
    ''' </summary>
    ''' <remarks></remarks>
    Down = 0
    ''' <summary>
    ''' Untouched the previously touched point on screen (Up Arrow?)
    ''' </summary>
    ''' <remarks></remarks>
    Up
    ''' <summary>
    ''' Changing touch position
    ''' </summary>
    ''' <remarks></remarks>
    Move
    ''' <summary>
    ''' Cancel touch without moving?
    ''' </summary>
    ''' <remarks></remarks>
    Cancel
End Enum

#End Region
