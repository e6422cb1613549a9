namespace WELVAVEX.Generales
{
    /// <summary>
    /// The enumerations TRH.8.cs imports with `using static`; none of its lines names a member yet.
    /// </summary>
    public static class Enumeraciones
    {
    }
}
