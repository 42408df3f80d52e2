using System;
using Solvetix.Core.Mapping;

namespace Solvetix.Core
{
	/// <summary>
	/// No stored object of ObjectType has ObjectID (or matches the description the ID holds).
	/// </summary>
	public class ObjectNotFoundException : SolvetixException
	{
		private Type _objectType;
		private object _objectID;
		private MapperBase _mapper;

		public ObjectNotFoundException(Type objectType, object objectID, MapperBase mapper)
			: base(string.Format("Object of type {0} with ID {1} was not found", objectType, objectID))
		{
			_objectType = objectType;
			_objectID = objectID;
			_mapper = mapper;
		}

		public Type ObjectType
		{
			get { return _objectType; }
		}

		public object ObjectID
		{
			get { return _objectID; }
		}

		public MapperBase Mapper
		{
			get { return _mapper; }
		}
	}
}
