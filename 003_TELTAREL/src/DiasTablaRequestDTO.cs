/*
 * Request body carrying a single integer day count, Dias, with no range check.
 */
namespace TELTAREL;

public class DiasTablaRequestDTO
{
    public int Dias { get; set; }
}
