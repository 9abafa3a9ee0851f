' Choices of integration method; None is 0, and each Runge-Kutta member's value equals the digit
' in its name.
Namespace Grasshopper.Kernel.Types
  Public Enum GH_DifferentialSolver
    None = 0
    Euler = 1
    RungeKutta2 = 2
    RungeKutta3 = 3
    RungeKutta4 = 4
  End Enum
End Namespace
