/*
 * Declares a Boolean delegate taking a ModelEntity and a value, which must assign its ValidityItem
 * out parameter.
 */
using System;
using CalraVia.GalviVex.Model;
using CalraVia.Core.Validation.ProjectsValidity;

namespace CalraVia.GalviVex.Managers
{
    internal delegate Boolean FormalCheckRequiredCallback(ModelEntity ntt, Object value, out ValidityItem item, bool setEntityStatus);
}
