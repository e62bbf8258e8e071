/*
 * Holds a name given at construction and returns it through GetName.
 */
namespace Kwt
{
  class Component
  {
    private string name;

    public Component(string pName)
    {
      this.name = pName;
    }

    public string GetName()
    {
      return this.name;
    }
  }
}
