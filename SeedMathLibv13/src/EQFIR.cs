namespace SeedMathLibv13
{
    /// <summary>
    /// The target curve that FIR holds; FIR.cs names the type and no member of it.
    /// </summary>
    public class EQFIR
    {
    }
}
