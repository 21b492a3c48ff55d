Imports CoveUtil.OmniStore

Namespace Info
    Public MustInherit Class CommInfo
        Public Property CommItem As IStorable 'Commitem is stored class of the item being retrieved (ScannedDisk, HashableFile, etc)
        Public Property Store As Store
        Public MustOverride Sub Changed()

        ''' <summary>
        ''' Empty by default, so changes to other stored types never reach this instance.
        ''' </summary>
        Public Overridable Function GetAssociatedTypes() As Type()
            Return New Type() {}
        End Function

    End Class

End Namespace
