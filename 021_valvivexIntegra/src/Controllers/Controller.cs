namespace valvivex.Integra.Controllers
{
    /// <summary>
    /// Base dei controller: l'azione "Nome/Metodo" esegue il metodo pubblico Metodo della classe
    /// NomeController.
    /// </summary>
    public abstract class Controller
    {
    }
}
