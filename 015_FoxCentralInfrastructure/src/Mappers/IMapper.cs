/*
 * Generic one-way conversion, used by NwcClient for variables and HTTP responses.
 */
namespace FoxCentral.Infrastructure.Mappers;

public interface IMapper<TInput, TOutput>
{
    TOutput Map(TInput inputDto);
}
