// Espacios de nombres que importan Funciones.cs, ValComercioExt10.cs y ValComercioExt11.cs; no aportan tipos.
namespace CatCCE { }
namespace sql { }
namespace CFDIClasico.Clases { }
