namespace AldaDex
{
    using System.Runtime.InteropServices;
    
    
    /// <summary>
    /// Image format codes passed across COM as plain integers, one code for each format.
    /// </summary>
    [Guid("CF30F0BC-0E51-4D10-AECC-3C2701F652C8")]
    public enum GuiImageType
    {
        
        BMP = 0,
        
        JPEG = 1,
        
        PNG = 2,
        
        GIF = 3,
    }
}
