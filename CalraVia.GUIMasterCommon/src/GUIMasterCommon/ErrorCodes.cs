/*
 * Error numbers, cast to int when a BTException is raised; members without a value continue from
 * the one before.
 */
namespace CalraVia.GUIMasterCommon
{
    public enum ErrorCodes
    {
        undefined = -1,
        cantCancelTmpDir = 1,
        alteredIniFile = 2,
        /// <summary>
        /// This is 3 and unableToCopyFolder is 4.
        /// </summary>
        cantEncodeHMAC,
        unableToCopyFolder,
        cantConstructGUIMaster = 10,
        ComponentsNodeNotValid = 100,
        /// <summary>
        /// Runs from 101 up to GroupNodeNotValid at 106.
        /// </summary>
        ComponentNotDefined,
        FileNotFound,
        UnableLoadComponent,
        NotGMC,
        RequiredGMCNotInConfig,
        GroupNodeNotValid
    }
}
