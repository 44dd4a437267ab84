namespace CalraVia.GalviVex.Model
{
    /// <summary>
    /// Callback per recuperare il valore di una foglia di un path all'interno di un xml di progetto
    /// </summary>
    /// <param name="path">Path della foglia di cui recuperare il valore</param>
    /// <returns>Valore del path della foglia specificata</returns>
    internal delegate string XmlProjectLeafValCallback(string path);
}
