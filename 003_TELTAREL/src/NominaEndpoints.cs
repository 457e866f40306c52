using System;
using System.Runtime.CompilerServices;
using TELTAREL;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace TELTAREL;

/// <summary>
/// Payroll period request; defaults to one day and active when the body omits those fields.
/// </summary>
public class PeriodoNominaRequestDTO
{
    private int _Id;
    private string _Descripcion;
    private int _Dias;
    private bool _Activo;
    public PeriodoNominaRequestDTO()
    {
        // An omitted Dias binds as 1 rather than 0.
        Dias = 1;
        Activo = true;
    }

    public int Id
    {
        get
        {
            return _Id;
        }
        set
        {
            _Id = value;
        }
    }

    public string Descripcion
    {
        get
        {
            return _Descripcion;
        }
        set
        {
            _Descripcion = value;
        }
    }

    public int Dias
    {
        get
        {
            return _Dias;
        }
        set
        {
            _Dias = value;
        }
    }

    public bool Activo
    {
        get
        {
            return _Activo;
        }
        set
        {
            _Activo = value;
        }
    }
}

/// <summary>
/// Generic id, description and active request shared by simple payroll catalogs; Activo defaults to
/// true.
/// </summary>
public class CatalogoDescripcionRequestDTO
{
    private int _Id;
    private string _Descripcion;
    private bool _Activo;
    public CatalogoDescripcionRequestDTO()
    {
        Activo = true;
    }

    public int Id
    {
        get
        {
            return _Id;
        }
        set
        {
            _Id = value;
        }
    }

    public string Descripcion
    {
        get
        {
            return _Descripcion;
        }
        set
        {
            _Descripcion = value;
        }
    }

    public bool Activo
    {
        get
        {
            return _Activo;
        }
        set
        {
            _Activo = value;
        }
    }
}

/// <summary>
/// No defaults: a missing Fecha binds as DateTime.MinValue.
/// </summary>
public class DiaFestivoRequestDTO
{
    private int _Id;
    private DateTime _Fecha;
    private string _Descripcion;

    public int Id
    {
        get
        {
            return _Id;
        }
        set
        {
            _Id = value;
        }
    }

    public DateTime Fecha
    {
        get
        {
            return _Fecha;
        }
        set
        {
            _Fecha = value;
        }
    }

    public string Descripcion
    {
        get
        {
            return _Descripcion;
        }
        set
        {
            _Descripcion = value;
        }
    }
}

/// <summary>
/// Links an employee to a branch; both ids default to 0 when omitted, and Activo defaults to true.
/// </summary>
public class JefeRequestDTO
{
    private int _Id;
    private int _EmpleadoId;
    private int _SucursalId;
    private bool _Activo;
    public JefeRequestDTO()
    {
        Activo = true;
    }

    public int Id
    {
        get
        {
            return _Id;
        }
        set
        {
            _Id = value;
        }
    }

    public int EmpleadoId
    {
        get
        {
            return _EmpleadoId;
        }
        set
        {
            _EmpleadoId = value;
        }
    }

    public int SucursalId
    {
        get
        {
            return _SucursalId;
        }
        set
        {
            _SucursalId = value;
        }
    }

    public bool Activo
    {
        get
        {
            return _Activo;
        }
        set
        {
            _Activo = value;
        }
    }
}
