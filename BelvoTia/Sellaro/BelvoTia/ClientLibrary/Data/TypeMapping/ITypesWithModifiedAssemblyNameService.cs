/*
 * Contract for listing the types whose assembly name is modified and for mapping types to metadata
 * strings.
 */
using System;
using System.Collections.Generic;

namespace Sellaro.BelvoTia.ClientLibrary.Data.TypeMapping
{
    public interface ITypesWithModifiedAssemblyNameService
    {
        List<Type> GetAllTypesWithModifiedAssemblyName();
        Dictionary<Type, string> GetTypeMetadataMappings();
    }
}
