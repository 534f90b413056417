' Replaces the target dictionary's contents with the source's: it clears the target, then copies
' every key and value.
Option Strict On
Option Explicit On

Public Module DictionaryExtensions

    <Runtime.CompilerServices.Extension>
    Public Sub CopyFrom(Of TKey, TValue)(target As Dictionary(Of TKey, TValue), source As Dictionary(Of TKey, TValue))
        target.Clear()
        For Each kvp In source
            target(kvp.Key) = kvp.Value
        Next
    End Sub

End Module
