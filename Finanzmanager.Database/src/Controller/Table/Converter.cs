/*
 * Translates between .NET types, ADO.NET DbType values and textual column type names, with static
 * lookups that keep no state. CreateTable uses FromStringToSystemType to type the DataTable
 * columns it fills with default rows.
 */
using System;
using System.Data;

namespace Finanzmanager.Database.Controller.Table
{
    public class Converter
    {
        /// <summary>
        /// Matches by exact type equality in the listed order. Any type not listed, including
        /// derived types and char, falls through to DbType.Object. typeof(Nullable) is the static
        /// System.Nullable class, so an int? argument matches neither that check nor the int check,
        /// and it also yields Object.
        /// </summary>
        public static DbType FromSystemTypeToDbType(Type Type)
        {
            if (Type == typeof(Nullable)) { return DbType.Object; }                       //nullable
            if (Type == typeof(short)) { return DbType.Int16; }                           //Int16
            if (Type == typeof(int)) { return DbType.Int32; }                             //Int32
            if (Type == typeof(float)) { return DbType.Single; }                          //float
            if (Type == typeof(double)) { return DbType.Double; }                         //double
            if (Type == typeof(Decimal)) { return DbType.Decimal; }                       //Decimal
            if (Type == typeof(DateTime)) { return DbType.DateTime; }                     //DateTime
            if (Type == typeof(string)) { return DbType.String; }                         //string
            if (Type == typeof(object)) { return DbType.Object; }                         //Object
            if (Type == typeof(Exception)) { return DbType.Object; }                      //Exception
            if (Type == typeof(Boolean)) { return DbType.Boolean; }                       //Boolean
            if (Type == typeof(sbyte)) { return DbType.SByte; }                           //SByte
            if (Type == typeof(byte)) { return DbType.Byte; }                             //Byte
            if (Type == typeof(UInt16)) { return DbType.UInt16; }                         //UInt16
            if (Type == typeof(UInt32)) { return DbType.UInt32; }                         //UInt32
            if (Type == typeof(Int64)) { return DbType.Int64; }                           //Int64
            if (Type == typeof(UInt64)) { return DbType.UInt64; }                         //UInt64
            if (Type == typeof(Guid)) { return DbType.Guid; }                             //Guid
            if (Type == typeof(Byte[])) { return DbType.Object; }                         //Array
            if (Type == typeof(TimeSpan)) { return DbType.Object; }                       //TimeSpan
            return System.Data.DbType.Object;
        }

        /// <summary>
        /// Compares case-insensitively through ToLower, so CURRENCY gives Decimal and Text gives
        /// string. Any unlisted name such as integer yields object, the same as oleobject, and a
        /// null argument throws NullReferenceException.
        /// </summary>
        public static Type FromStringToSystemType(string Type)
        {
            switch (Type.ToLower())
            {
                case "string":
                case "memo":
                case "text":
                case "varchar":
                    return typeof(string);

                case "currency":
                    return typeof(Decimal);

                case "logical":
                    return typeof(bool);

                case "oleobject":
                    return typeof(object);
                    
                default:
                    return typeof(object);
            }
        }
    }
}
