using System;

namespace DRAVADEX.AutoGeneradorDTE
{
    /// <summary>
    /// Conversiones de los campos de texto de las plantillas.
    /// </summary>
    public static class Utilidades
    {
        /// <summary>
        /// Convierte el campo al tipo pedido. Un campo vacío da el valor por defecto del tipo; uno
        /// que no se puede convertir lanza su excepción.
        /// </summary>
        public static T ConStr<T>(this string valor)
        {
            if (string.IsNullOrWhiteSpace(valor))
                return default(T);

            return (T)Convert.ChangeType(valor.Trim(), typeof(T));
        }

        /// <summary>
        /// Devuelve el campo, o el valor por defecto cuando viene en blanco.
        /// </summary>
        public static string DefStr(this string valor, string porDefecto)
        {
            return string.IsNullOrWhiteSpace(valor) ? porDefecto : valor.Trim();
        }
    }
}
