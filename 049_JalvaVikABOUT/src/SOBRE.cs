namespace JalvaVik_ABOUT
{
    /// <summary>About box of JalvaVik: AgroCAD's box under the JalvaVik name.</summary>
    public class SOBRE : AgroCAD_ABOUT.SOBRE
    {
        public SOBRE() : base("JalvaVik")
        {
        }
    }
}
