namespace CfdiEltavo.Clases.CatFranjaFronteriza {
    /// <summary>
    /// Claves de producto o servicio a las que aplica el estimulo de la franja fronteriza (IVA 8%).
    /// Como en c_CodigoPostal, el valor de cada miembro es la clave misma y la pertenencia se prueba
    /// con Enumeraciones.GetEnum ("Item" + clave). El catalogo completo del SAT no esta en el
    /// repositorio; se listan las claves que se conocen.
    /// </summary>
    public enum c_ClaveProdServ {
        Item01010101 = 1010101,
    }
}
