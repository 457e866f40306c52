/*
 * Holds a request body with an id, an employee id, a branch id and an active flag, exposed through
 * plain get/set properties over private fields.
 */
using System;
using System.Runtime.CompilerServices;
using TELTAREL;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace TELTAREL;

public class JefeRequestDTO
{
    private int _Id;
    private int _EmpleadoId;
    private int _SucursalId;
    private bool _Activo;
    /// <summary>
    /// Activo starts as true, so a JSON body that leaves it out deserializes as active.
    /// </summary>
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
