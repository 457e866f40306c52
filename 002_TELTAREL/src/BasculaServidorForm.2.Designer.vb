Partial Class BasculaServidorForm
    Inherits Form

    ' Puerto que elige el administrador entre los que el servidor ve conectados a la maquina.

    ' Velocidad en baudios.

    ' Marca/protocolo del modelo de bascula.

    ' Caja a la que corresponde esta bascula (un servidor puede tener mas de una caja).

    ' Muestra el ultimo peso que el servidor leyo al guardar.

    ' Muestra en que estado va la configuracion (al cargar, y despues de guardar).

    ' Muestra la ruta donde el servidor guarda la configuracion.
End Class
