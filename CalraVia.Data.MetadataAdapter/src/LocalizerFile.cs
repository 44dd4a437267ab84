/*
 * Lists the localizer files of one package as CatalogueBTFile objects and returns an empty list
 * when no file rows load. Exceptions are not caught here.
 */
using System;
using System.Collections.Generic;
using CalraVia.Core.Exceptions;
using CalraVia.Data.DeviceIntManager;
using CyneVex;
using CalraVia.Data.ESMetadata;
using CalraVia.Data.ESMetadataHelpers;

namespace CalraVia.Data.MetadataAdapter
{
    public class LocalizerFile
    {
        public static List<CatalogueBTFile> GetFilesByIdPackage(int idPackage)
        {
            List<CatalogueBTFile> catFiles = new List<CatalogueBTFile>();
            En_FileCollection esFiles = new En_FileCollection();
            if (esFiles.LoadByIdPackage(idPackage))
            { 
                foreach (En_File esFile in esFiles)
                {
                    // A null build, version or release becomes -1. IdPackage comes from the
                    // argument rather than the row, and IdExtra is copied as read.
                    catFiles.Add(new CatalogueBTFile()
                        {
                            Build = esFile.Build ?? -1, 
                            Version = esFile.Version ?? -1 , 
                            Release = esFile.Release ?? -1, 
                            FileName = esFile.Filename, 
                            IdExtra = esFile.Id_Extra, 
                            IdPackage = idPackage
                        });
                }
            }
            return catFiles;
        }
    }
}
