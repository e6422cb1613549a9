namespace WELVAVEX.Generales
{
    /// <summary>
    /// The enumerations TRH.Tipos.cs imports with `using static`; none of its lines names a member yet.
    /// </summary>
    public static class Enumeraciones
    {
    }
}
