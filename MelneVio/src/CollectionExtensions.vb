' Adds extension methods that read, write and clear a Dictionary while holding a lock on its
' ICollection.SyncRoot. The writer and the clearer also dispose values that are being replaced or
' removed. They protect a dictionary only when every caller that touches it goes through these
' methods or locks the same SyncRoot.
Imports System.Collections.Generic
Imports System.Runtime.CompilerServices

Public Module CollectionExtensions

    <Extension()>
    Public Function GetValueThreaded(Of TKey, TValue)(ByVal dictObj As Dictionary(Of TKey, TValue), key As TKey, defaultValue As TValue) As TValue
        If dictObj IsNot Nothing Then
            ' SyncRoot is one shared object per dictionary, so every method here serializes on the
            ' same lock for a given instance.
            Dim lockObject As Object = CType(dictObj, ICollection).SyncRoot
            SyncLock lockObject
                Dim value As TValue = Nothing
                If Not dictObj.TryGetValue(key, value) Then
                    Return defaultValue
                Else
                    Return value
                End If
            End SyncLock
        Else
            ' A null dictionary returns Nothing, which is the default of TValue, and not
            ' defaultValue.
            Return Nothing
        End If
    End Function

    <Extension()>
    Public Sub SetValueThreaded(Of TKey, TValue)(ByVal dictObj As Dictionary(Of TKey, TValue), key As TKey, Value As TValue)
        If dictObj IsNot Nothing Then
            Dim lockObject As Object = CType(dictObj, ICollection).SyncRoot
            SyncLock lockObject
                ' The nested call takes the same lock again, which a .NET Monitor allows on the
                ' same thread. Passing Nothing as the default makes a missing key give Nothing, so
                ' nothing is disposed. The old value is skipped when it is the very instance being
                ' stored, which keeps a live object from being disposed.
                Dim disposable As System.IDisposable = TryCast(dictObj.GetValueThreaded(key, Nothing), System.IDisposable)
                If disposable IsNot Nothing AndAlso Not Object.ReferenceEquals(disposable, Value) Then
                    disposable.Dispose()
                End If
                disposable = Nothing
                dictObj(key) = Value
            End SyncLock
        End If
    End Sub

    <Extension()>
    Public Sub ClearThreaded(Of TKey, TValue)(ByVal dictObj As Dictionary(Of TKey, TValue))
        If dictObj IsNot Nothing Then
            Dim lockObject As Object = CType(dictObj, ICollection).SyncRoot
            SyncLock lockObject

                ' The check is on the declared TValue and not on each value. For example, a
                ' Dictionary(Of String, Object) holding disposable objects is cleared without
                ' disposing any of them, unlike SetValueThreaded, which tests each value.
                If GetType(IDisposable).IsAssignableFrom(GetType(TValue)) Then
                    For Each disp As IDisposable In dictObj.Values
                        If disp IsNot Nothing Then
                            disp.Dispose()
                        End If
                    Next
                End If

                dictObj.Clear()
            End SyncLock
        End If
    End Sub
End Module
