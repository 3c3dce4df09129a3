/*
 * Empty class with a parameterless constructor and no members.
 */
namespace edu.obrelia.zalbemex {
    public class EmptyPlaceholder { public EmptyPlaceholder() { } }
}
