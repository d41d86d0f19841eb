''' <summary>
''' Holds the general profile, tier and level values of an H.265 profile_tier_level structure as
''' plain public fields, with the profile compatibility flags kept as a Boolean array.
''' </summary>
Public Structure sH265ProfileTierLevel
    Public general_profile_space As Integer
    Public general_tier_flag As Boolean
    Public general_profile_idc As Integer
    Public general_profile_compatibility_flag() As Boolean              '32 Flags, of which only 1 set
    Public general_progressive_source_flag As Boolean
    Public general_interlaced_source_flag As Boolean
    Public general_non_packed_constraint_flag As Boolean
    Public general_frame_only_constraint_flag As Boolean
    Public general_level_idc As Integer
End Structure
