' Picks the single injected factory whose AppliesTo accepts a sync config and lets it build the
' IExternalSync; when no factory applies, Create returns Nothing.
Option Strict On
Option Explicit On
Imports ZalsaLio.Core.SharedKernel.ExternalSync
Imports ZalsaLio.Core.SharedKernel.DomainObjects
Imports System.Linq

Public Class ExternalSyncStrategy
    Implements IExternalSyncStrategy

    Private ReadOnly _factories() As IExternalSyncFactory

    Public Sub New(factories() As IExternalSyncFactory)
        _factories = factories
    End Sub

    Public Function Create(externalSyncConfig As ZalsaLio.Core.Types.__ExternalSync.ExternalSyncConfig) As IExternalSync Implements IExternalSyncStrategy.Create
        ' SingleOrDefault throws InvalidOperationException if two or more factories accept the
        ' same config, so their AppliesTo rules must not overlap.
        Dim matchingFactory = _factories.SingleOrDefault(
                        Function(factory)
                            Return factory.AppliesTo(externalSyncConfig)
                        End Function)
        If matchingFactory Is Nothing Then
            Return Nothing
        End If
        Return matchingFactory.Create(externalSyncConfig)
    End Function
End Class
