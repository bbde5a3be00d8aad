Partial Module ClusterModule

    ''' <summary>
    ''' Kinds of cluster set. None is 0, since LayoutParser reads 0 as "no kind given".
    ''' </summary>
    Friend Enum ClusterInfo As Integer
        MIRROR = 1
        RAID0 = 2
        RAID5 = 3
        RAID6 = 4
    End Enum

End Module
