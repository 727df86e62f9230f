/*
 * Exposes a TypeMetadataMappings table and builds a new instance on each call: one method returns
 * the whole dictionary, the other only its key types.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace Sellaro.BelvoTia.ClientLibrary.Data.TypeMapping
{
	public class TypesWithModifiedAssemblyNameService : ITypesWithModifiedAssemblyNameService
	{
		public List<Type> GetAllTypesWithModifiedAssemblyName()
		{
			return new TypeMetadataMappings().TypeMappings.Keys.ToList();
		}

		public Dictionary<Type, string> GetTypeMetadataMappings()
		{
			return new TypeMetadataMappings().TypeMappings;
		}
	}
}
