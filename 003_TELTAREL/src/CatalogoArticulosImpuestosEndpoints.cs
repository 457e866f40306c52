/*
 * Request and response shapes for bulk tax and short-name work on the article catalog. Requests
 * choose which lines get an IVA assignment and carry flags that limit updates to items without a
 * tax or without a short name. Responses report counts rather than rows: one total of affected
 * rows, three short-name counters, and four family-tax counters. Every type is a mutable property
 * bag with a parameterless constructor, and none holds logic.
 */
using System.Collections.Generic;
using TELTAREL;

namespace TELTAREL;

public class AsignarIvaPorLineaRequestDTO
{
    /// <summary>
    /// Nullable, so a body without LineaIds leaves it null, which is not the same as an empty list.
    /// </summary>
    private List<int>? _LineaIds;
    private int _ImpuestoId;
    private bool _SoloSinIva;

    public AsignarIvaPorLineaRequestDTO() { }

    public List<int>? LineaIds
    {
        get { return _LineaIds; }
        set { _LineaIds = value; }
    }

    public int ImpuestoId
    {
        get { return _ImpuestoId; }
        set { _ImpuestoId = value; }
    }

    public bool SoloSinIva
    {
        get { return _SoloSinIva; }
        set { _SoloSinIva = value; }
    }
}

public class FilasAfectadasResponseDTO
{
    private int _Filas;

    public FilasAfectadasResponseDTO() { }

    public int Filas
    {
        get { return _Filas; }
        set { _Filas = value; }
    }
}

public class AplicarImpuestosFamiliaRequestDTO
{
    private bool _SoloSinImpuesto;

    public AplicarImpuestosFamiliaRequestDTO() { }

    public bool SoloSinImpuesto
    {
        get { return _SoloSinImpuesto; }
        set { _SoloSinImpuesto = value; }
    }
}

public class GenerarNombresCortosRequestDTO
{
    private bool _SoloVacios;

    public GenerarNombresCortosRequestDTO() { }

    public bool SoloVacios
    {
        get { return _SoloVacios; }
        set { _SoloVacios = value; }
    }
}

/// <summary>
/// The three counters are kept separately, so one response can show how many names were written,
/// how many were left unchanged, and how many were counted as duplicates.
/// </summary>
public class NombresCortosResponseDTO
{
    private int _Escritos;
    private int _SinCambio;
    private int _Duplicados;

    public NombresCortosResponseDTO() { }

    public int Escritos
    {
        get { return _Escritos; }
        set { _Escritos = value; }
    }

    public int SinCambio
    {
        get { return _SinCambio; }
        set { _SinCambio = value; }
    }

    public int Duplicados
    {
        get { return _Duplicados; }
        set { _Duplicados = value; }
    }
}

/// <summary>
/// Four separate counters: the IVA and IEPS counts are reported apart from the deactivated and
/// reactivated counts, and none of them is a total of the others.
/// </summary>
public class ImpuestosFamiliaResponseDTO
{
    private int _Iva;
    private int _Ieps;
    private int _Desactivados;
    private int _Reactivados;

    public ImpuestosFamiliaResponseDTO() { }

    public int Iva
    {
        get { return _Iva; }
        set { _Iva = value; }
    }

    public int Ieps
    {
        get { return _Ieps; }
        set { _Ieps = value; }
    }

    public int Desactivados
    {
        get { return _Desactivados; }
        set { _Desactivados = value; }
    }

    public int Reactivados
    {
        get { return _Reactivados; }
        set { _Reactivados = value; }
    }
}
