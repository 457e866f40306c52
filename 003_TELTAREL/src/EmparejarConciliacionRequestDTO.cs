/*
 * Carries a request's repository and user ids, a date range, an integer day count and a list of
 * statement lines, with plain get/set properties over backing fields and no logic of its own.
 */
using System;
using System.Collections.Generic;

namespace TELTAREL;

public class EmparejarConciliacionRequestDTO
{
    private int _RepositorioId;

    private DateTime _Desde;

    /// <summary>
    /// No check ties Hasta to Desde, so a range with Hasta before Desde is stored as given.
    /// </summary>
    private DateTime _Hasta;

    private int _DiasDesfase;

    private int _UsuarioId;

    /// <summary>
    /// Nothing initializes this list, so Lineas is null until a caller assigns it.
    /// </summary>
    private List<LineaEstadoCuentaDTO> _Lineas;

    public int RepositorioId { 
        get => _RepositorioId; 
        set => _RepositorioId = value; 
    }

    public DateTime Desde {
        get => _Desde; 
        set => _Desde = value; 
    }

    public DateTime Hasta { 
        get => _Hasta; 
        set => _Hasta = value; 
    }
    
    public int DiasDesfase { 
        get => _DiasDesfase; 
        set => _DiasDesfase = value; 
    }

    public int UsuarioId { 
        get => _UsuarioId; 
        set => _UsuarioId = value; 
    }
    
    public List<LineaEstadoCuentaDTO> Lineas { 
        get => _Lineas; 
        set => _Lineas = value; 
    }
}
