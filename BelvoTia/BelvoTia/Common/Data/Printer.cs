/*
 * Serializable printer record whose Id and Name are fixed at construction; DisplayName starts as
 * Name and can be changed afterwards.
 */
using System;
using System.ComponentModel;

namespace BelvoTia.Common.Data
{
    [Serializable]
    public class Printer
    {
        public Printer(Guid id, string name)
        {
            Id = id;
            Name = name;
            DisplayName = Name;
        }

        public string DisplayName { get; set; }
        public Guid Id { get; private set; }
        public string Name { get; private set; }
    }
}
