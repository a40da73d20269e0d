/*
 * Exercises the mappers registered by MapperModule: CVar lists to input-variable DTOs, CVars to
 * JSON schema properties and then to a job schema DTO, CVar to CVariable and back, and Job to its
 * view model. Every test builds its CVars through Var and resolves mappers from one shared Autofac
 * container. The tests check mapped names, data types, required flags and serialized schema keys.
 */
using Autofac;
using FoxCentral.Domain;
using FoxCentral.Domain.Dtos;
using FoxCentral.Infrastructure.Mappers;
using FoxCentral.Web.Mappers;
using FoxCentral.Web.Models.ViewModels;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Newtonsoft.Json.Schema;
using NorroVex;
using Xunit;

namespace FoxCentral.Web.Tests;

public class MapperTests
{
    /// <summary>
    /// The container is static, so the module is registered once and every test resolves its
    /// mappers from the same container.
    /// </summary>
    private static readonly IContainer Container = BuildContainer();

    private static IContainer BuildContainer()
    {
        var builder = new ContainerBuilder();
        builder.RegisterModule<MapperModule>();
        return builder.Build();
    }

    /// <summary>
    /// Every variable is flagged as an input variable; only the name, data type and required flag
    /// vary.
    /// </summary>
    private static CVar Var(string name, CVar.genmVariableDataType type, bool required) =>
        new CVar { Name = name, DataType = type, InputVariable = true, InputVarRequired = required };

    [Fact]
    public void CVarListMapsToInputVariablesSkippingNulls()
    {
        var mapper = Container.Resolve<IMapper<List<CVar>, List<InputVariableDto>>>();

        // The null in the middle is dropped, so two results come back in input order. Str maps to
        // String and Lng maps to Int.
        var result = mapper.Map(new List<CVar> { Var("Customer", CVar.genmVariableDataType.Str, true), null, Var("Count", CVar.genmVariableDataType.Lng, false) });

        Assert.Equal(new[] { "Customer", "Count" }, result.Select(v => v.Name));
        Assert.Equal(new[] { CVariableDataType.String, CVariableDataType.Int }, result.Select(v => v.DataType));
        Assert.Equal(new[] { true, false }, result.Select(v => v.IsRequired));
    }

    [Fact]
    public void ARequiredVariableStaysRequired_AndNeedsAValue()
    {
        // The required flag must survive the round trip back to CVar and both conversions, to an
        // input variable and to an output variable.
        var variable = CVariableMapper.MapCVarToCVariable(Var("Amount", CVar.genmVariableDataType.Dbl, true));

        Assert.True(CVariableMapper.MapCVariableToCVar(variable).InputVarRequired);
        Assert.True(variable.ToInputVariable().InputVarRequired);
        Assert.True(variable.ToOutputVariable().InputVarRequired);
        // A Decimal variable that is marked required but has no value must produce at least one
        // validation error.
        var missing = new CVariableViewModel { DataType = CVariableDataType.Decimal, InputVarRequired = true };
        Assert.NotEmpty(missing.Validate(new System.ComponentModel.DataAnnotations.ValidationContext(missing)));
    }

    [Fact]
    public void CVarsMapToJobSchemaWithRequiredStringsAndDateFormat()
    {
        var cVarMapper = Container.Resolve<IMapper<CVar, JSchema>>();
        var schema = new JSchema { Type = JSchemaType.Object, Title = "Inputs" };
        // Each CVar becomes a property keyed by its name, and only required ones are added to the
        // Required list.
        foreach (var cVar in new[] { Var("Customer", CVar.genmVariableDataType.Str, true), Var("Due", CVar.genmVariableDataType.Dat, false) })
        {
            schema.Properties.Add(cVar.Name, cVarMapper.Map(cVar));
            if (cVar.InputVarRequired)
            {
                schema.Required.Add(cVar.Name);
            }
        }

        var dto = Container.Resolve<IMapper<JSchema, JobSchemaDto>>().Map(schema);
        // The DTO is serialized with Json.NET and parsed again, so the assertions see the JSON
        // keys the DTO actually writes.
        var json = JObject.Parse(JsonConvert.SerializeObject(dto));

        Assert.Equal("object", (string)json["type"]);
        Assert.Equal("Inputs", (string)json["title"]);
        // The required string gets minLength 1 and its name as its description. The optional Dat
        // variable becomes a string with date-time format and no minLength.
        Assert.Equal(1, (int)json["properties"]["Customer"]["minLength"]);
        Assert.Equal("Customer", (string)json["properties"]["Customer"]["description"]);
        Assert.Equal("string", (string)json["properties"]["Due"]["type"]);
        Assert.Equal("date-time", (string)json["properties"]["Due"]["format"]);
        Assert.Null(json["properties"]["Due"]["minLength"]);
        Assert.Equal(new[] { "Customer" }, json["required"].Values<string>());
    }

    [Fact]
    public void ImageVariableHasNoSchemaType()
    {
        var cVarMapper = Container.Resolve<IMapper<CVar, JSchema>>();

        // Image has no schema type, so mapping it throws instead of yielding a property.
        Assert.Throws<InvalidOperationException>(() => cVarMapper.Map(Var("Picture", CVar.genmVariableDataType.Image, false)));
    }

    [Fact]
    public void JobMapsToViewModel()
    {
        var mapper = Container.Resolve<IMapper<Job, JobViewModel>>();

        // The numeric Id comes out as the string "42" and the name is trimmed. ParallelJob true
        // also shows up as Parallel true.
        var viewModel = mapper.Map(new Job { Id = 42, Name = " Invoices ", ParallelJob = true });

        Assert.Equal("42", viewModel.Id);
        Assert.Equal("Invoices", viewModel.Name);
        Assert.True(viewModel.ParallelJob);
        Assert.True(viewModel.Parallel);
    }
}
