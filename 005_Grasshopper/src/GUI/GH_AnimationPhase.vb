Namespace Grasshopper.GUI
  ''' <summary>
  ''' Where a moment lies relative to the run of a GH_Animator.
  ''' </summary>
  Public Enum GH_AnimationPhase
    Before
    During
    After
  End Enum
End Namespace
