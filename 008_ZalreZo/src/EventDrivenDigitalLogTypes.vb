' Selects which transitions of a digital value count: false to true, true to false, or both.
Option Strict On
Option Explicit On
Imports System.Text.Json
Public Enum EventDrivenDigitalLogTypes
    FalseToTrue
    TrueToFalse
    Both
End Enum
