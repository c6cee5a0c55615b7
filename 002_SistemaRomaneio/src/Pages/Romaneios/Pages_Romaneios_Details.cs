/*
 * Renders the details page for one romaneio record, read from the page model's Romaneio, with a
 * header, summary metrics, a details grid and several post forms: change status, add a cargo item,
 * and delete the romaneio or a single item. ExecuteAsync writes fixed markup through WriteLiteral
 * and model values through Write, and hands every tag-helper element to RenderTagAsync.
 * RenderTagAsync opens a scope in the shared TagHelperScopeManager, lets a configure callback
 * attach helpers and attributes, runs them, writes the result and closes the scope. Child content
 * is passed as Func<Task> delegates, so nested elements render inside their parent's scope in call
 * order. LabelAsync, SelectAsync, InputAsync, OptionAsync and ValidationMessageAsync each wrap
 * that pattern for one element kind and bind it to a DetailsModel member through ModelFor.
 */
using System;
using System.Collections.Generic;
using System.Linq.Expressions;
using System.Threading.Tasks;
using Microsoft.AspNetCore.Html;
using Microsoft.AspNetCore.Mvc.Razor.Internal;
using Microsoft.AspNetCore.Mvc.Rendering;
using Microsoft.AspNetCore.Mvc.TagHelpers;
using Microsoft.AspNetCore.Mvc.ViewFeatures;
using Microsoft.AspNetCore.Razor.Runtime.TagHelpers;
using Microsoft.AspNetCore.Razor.TagHelpers;

[assembly: global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemAttribute(typeof(SistemaRomaneio.Pages.Romaneios.Pages_Romaneios_Details), @"mvc.1.0.razor-page", @"/Pages/Romaneios/Details.cshtml")]
namespace SistemaRomaneio.Pages.Romaneios
{
    using global::System.Linq;
    using global::Microsoft.AspNetCore.Mvc;
    using SistemaRomaneio.Pages;
    using SistemaRomaneio.Models;
    using SistemaRomaneio.Services;

    /// <summary>
    /// The {id:int} constraint lets a request reach this page only when the id segment parses as an
    /// integer; any other value fails to match the route.
    /// </summary>
    [global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemMetadataAttribute("RouteTemplate", "{id:int}")]
    [global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemMetadataAttribute("Identifier", "/Pages/Romaneios/Details.cshtml")]
    [global::System.Runtime.CompilerServices.CreateNewOnMetadataUpdateAttribute]
    internal sealed class Pages_Romaneios_Details : global::Microsoft.AspNetCore.Mvc.RazorPages.Page
    {
        /// <summary>
        /// Shared child content for elements with no body, such as inputs, validation spans and the
        /// summary div; it writes nothing and completes at once.
        /// </summary>
        private static readonly Func<Task> NoContent = () => Task.CompletedTask;

        /// <summary>
        /// One runner is reused for every element; it runs the tag helpers registered on the
        /// execution context it is given.
        /// </summary>
        private readonly TagHelperRunner _tagHelperRunner = new TagHelperRunner();
        /// <summary>
        /// Stays null until the first element is rendered; always read it through ScopeManager.
        /// </summary>
        private TagHelperScopeManager _scopeManager;

        /// <summary>
        /// Created lazily with the page's start and end writing-scope methods, so child content
        /// written inside a scope is buffered for the tag helpers instead of going straight to the
        /// response. Begin and End must be called in pairs; RenderTagAsync keeps that pairing.
        /// </summary>
        private TagHelperScopeManager ScopeManager =>
            _scopeManager ??= new TagHelperScopeManager(StartTagHelperWritingScope, EndTagHelperWritingScope);

        public async override global::System.Threading.Tasks.Task ExecuteAsync()
        {
            // Model.Romaneio must be non-null from here on, because every section below
            // dereferences it without a check.
            ViewData["Title"] = Model.Romaneio.Numero;

            WriteLiteral("\n<section class=\"page-header\">\n    <div>\n        <p class=\"eyebrow\">Romaneio</p>\n        <h1>");
            Write(Model.Romaneio.Numero);
            WriteLiteral("</h1>\n    </div>\n    <div class=\"d-flex gap-2\">\n        ");
            // The AnchorTagHelper builds the href from routing for page /Index, while the class
            // attribute is added as plain HTML and passes through unchanged.
            await RenderTagAsync("a", TagMode.StartTagAndEndTag, Content("Voltar"), context =>
            {
                var anchor = CreateTagHelper<AnchorTagHelper>();
                context.Add(anchor);
                context.AddHtmlAttribute(HtmlAttribute("class", "btn btn-outline-secondary"));
                anchor.Page = "/Index";
                context.AddTagHelperAttribute("asp-page", anchor.Page, HtmlAttributeValueStyle.DoubleQuotes);
            });
            WriteLiteral("\n        ");
            await RenderTagAsync("form", TagMode.StartTagAndEndTag, Content("\n            <button class=\"btn btn-outline-danger\" type=\"submit\">Excluir</button>\n        "), context =>
            {
                // AddPostForm makes this a post to the DeleteRomaneio handler.
                var form = AddPostForm(context, "DeleteRomaneio");
                // The id route value puts the current record's id into the generated action URL,
                // so the handler knows which romaneio to delete.
                AddRouteValue(context, form.RouteValues, "id", Model.Romaneio.Id.ToString());
                // The browser runs this before submitting; when the user cancels, confirm returns
                // false and the form is not sent.
                context.AddHtmlAttribute(HtmlAttribute("onsubmit", "return confirm('Excluir este romaneio?');"));
            });
            WriteLiteral("\n    </div>\n</section>\n\n<section class=\"summary-grid\">\n    <div class=\"metric\">\n        <span>Quantidade</span>\n        <strong>");
            // N2 gives two decimals with the current culture's separators; for example 1234.5
            // becomes 1,234.50 under en-US and 1.234,50 under pt-BR.
            Write(Model.Romaneio.QuantidadeTotal.ToString("N2"));
            WriteLiteral("</strong>\n    </div>\n    <div class=\"metric\">\n        <span>Peso total</span>\n        <strong>");
            Write(Model.Romaneio.PesoTotalKg.ToString("N2"));
            WriteLiteral(" kg</strong>\n    </div>\n    <div class=\"metric\">\n        <span>Valor total</span>\n        <strong>");
            // C uses the current culture's currency symbol and decimal rules; nothing here sets a
            // culture, so the output follows whatever culture the request runs under.
            Write(Model.Romaneio.ValorTotal.ToString("C"));
            WriteLiteral("</strong>\n    </div>\n    <div class=\"metric\">\n        <span>Pago/saco produtor</span>\n        <strong>");
            Write(Model.Romaneio.ValorPagoProdutor.ToString("C"));
            WriteLiteral("</strong>\n    </div>\n    <div class=\"metric\">\n        <span>Total pago produtor</span>\n        <strong>");
            Write(Model.Romaneio.ValorPagoProdutorTotal.ToString("C"));
            WriteLiteral("</strong>\n    </div>\n    <div class=\"metric\">\n        <span>Valor vendedor</span>\n        <strong>");
            Write(Model.Romaneio.ValorVendedor.ToString("C"));
            WriteLiteral("</strong>\n    </div>\n    <div class=\"metric\">\n        <span>Valor médio/qtd.</span>\n        <strong>");
            // ValorMedioQuantidade is nullable; when it has no value the null-conditional yields
            // null and a dash is shown instead.
            Write(Model.Romaneio.ValorMedioQuantidade?.ToString("C") ?? "-");
            WriteLiteral("</strong>\n    </div>\n</section>\n\n<section class=\"details-grid\">\n    <div><span>Data</span><strong>");
            // In a .NET custom format the slash stands for the culture's date separator, so the
            // separator can differ from a literal slash under some cultures.
            Write(Model.Romaneio.Data.ToString("dd/MM/yyyy"));
            WriteLiteral("</strong></div>\n    <div><span>Produtor</span><strong>");
            // Write HTML-encodes these strings, so characters such as < or & in free-text fields
            // appear as text rather than markup.
            Write(Model.Romaneio.Produtor);
            WriteLiteral("</strong></div>\n    <div><span>Comprador</span><strong>");
            Write(Model.Romaneio.Comprador);
            WriteLiteral("</strong></div>\n    <div><span>Vendedor</span><strong>");
            Write(Model.Romaneio.Vendedor);
            WriteLiteral("</strong></div>\n    <div><span>Valor pago ao produtor por saco</span><strong>");
            Write(Model.Romaneio.ValorPagoProdutor.ToString("C"));
            WriteLiteral("</strong></div>\n    <div><span>Total pago ao produtor</span><strong>");
            Write(Model.Romaneio.ValorPagoProdutorTotal.ToString("C"));
            WriteLiteral("</strong></div>\n    <div><span>Valor do vendedor por carga</span><strong>");
            Write(Model.Romaneio.ValorVendedor.ToString("C"));
            WriteLiteral("</strong></div>\n    <div><span>Status</span><strong>");
            Write(Model.Romaneio.Status);
            WriteLiteral("</strong></div>\n    <div><span>Origem</span><strong>");
            Write(Model.Romaneio.Origem);
            WriteLiteral("</strong></div>\n    <div><span>Destino</span><strong>");
            Write(Model.Romaneio.Destino);
            WriteLiteral("</strong></div>\n    <div><span>Motorista</span><strong>");
            Write(Model.Romaneio.Motorista);
            WriteLiteral("</strong></div>\n    <div><span>Placa</span><strong>");
            Write(Model.Romaneio.Placa);
            WriteLiteral("</strong></div>\n</section>\n\n<section class=\"form-panel\">\n    <h2>Alterar status</h2>\n    ");
            // The body is async because it contains nested tag-helper elements; the configure
            // callback that follows makes the form a post to UpdateStatus carrying the current id.
            await RenderTagAsync("form", TagMode.StartTagAndEndTag, async () =>
            {
                WriteLiteral("\n        <div class=\"status-form\">\n            <div>\n                ");
                // The explicit text Status becomes the label body, so the LabelTagHelper does not
                // fill in text from the property's metadata.
                await LabelAsync(m => m.NovoStatus, Content("Status"));
                WriteLiteral("\n                ");
                // Inside a select bound with asp-for, each option whose value equals the current
                // NovoStatus is rendered as selected, which keeps the user's choice after a failed
                // post.
                await SelectAsync(m => m.NovoStatus, async () =>
                {
                    WriteLiteral("\n");
                    // The static StatusOptions list supplies each status as both the submitted
                    // value and the visible text.
                    foreach (var status in DetailsModel.StatusOptions)
                    {
                        WriteLiteral("                        ");
                        await OptionAsync(status, () =>
                        {
                            Write(status);
                            return Task.CompletedTask;
                        });
                        WriteLiteral("\n");
                    }
                    WriteLiteral("                ");
                });
                WriteLiteral("\n                ");
                // Shows the ModelState error recorded for NovoStatus; when there is none the span
                // renders empty.
                await ValidationMessageAsync(m => m.NovoStatus);
                WriteLiteral("\n            </div>\n            <div class=\"status-form-action\">\n                <button type=\"submit\" class=\"btn btn-success\">Salvar status</button>\n            </div>\n        </div>\n    ");
            }, context =>
            {
                var form = AddPostForm(context, "UpdateStatus");
                AddRouteValue(context, form.RouteValues, "id", Model.Romaneio.Id.ToString());
            });
            WriteLiteral("\n</section>\n\n<section class=\"form-panel\">\n    <h2>Lançar item da carga</h2>\n    ");
            await RenderTagAsync("form", TagMode.StartTagAndEndTag, async () =>
            {
                WriteLiteral("\n        ");
                // ModelOnly lists only errors added without a property key; errors tied to a
                // property appear in the spans next to their fields.
                await RenderTagAsync("div", TagMode.StartTagAndEndTag, NoContent, context =>
                {
                    var summary = CreateTagHelper<ValidationSummaryTagHelper>();
                    context.Add(summary);
                    summary.ValidationSummary = ValidationSummary.ModelOnly;
                    context.AddTagHelperAttribute("asp-validation-summary", summary.ValidationSummary, HtmlAttributeValueStyle.DoubleQuotes);
                    context.AddHtmlAttribute(HtmlAttribute("class", "text-danger"));
                });
                WriteLiteral("\n        <div class=\"item-grid\">\n            <div>\n                ");
                // An empty body lets the LabelTagHelper supply the text from the property's
                // display metadata or its name.
                await LabelAsync(m => m.NovoItem.Lote, NoContent);
                WriteLiteral("\n                ");
                // A null input type lets the InputTagHelper infer the type from the property's
                // type and metadata.
                await InputAsync(m => m.NovoItem.Lote, "form-control", null);
                WriteLiteral("\n            </div>\n            <div>\n                ");
                await LabelAsync(m => m.NovoItem.Produtor, NoContent);
                WriteLiteral("\n                ");
                await SelectAsync(m => m.NovoItem.Produtor, async () =>
                {
                    WriteLiteral("\n                    ");
                    // The empty-valued first option is shown when NovoItem.Produtor matches no
                    // producer; choosing it posts an empty string.
                    await OptionAsync("", Content("Selecione um produtor"));
                    WriteLiteral("\n");
                    // The producer's name is both value and text, so the form posts the name
                    // itself; an empty Produtores list leaves only the placeholder option.
                    foreach (var produtor in Model.Produtores)
                    {
                        WriteLiteral("                        ");
                        await OptionAsync(produtor.Nome, () =>
                        {
                            Write(produtor.Nome);
                            return Task.CompletedTask;
                        });
                        WriteLiteral("\n");
                    }
                    WriteLiteral("                ");
                });
                WriteLiteral("\n                <div class=\"field-action\">\n                    ");
                // The link to producer registration carries this page's address, so the
                // registration page can send the user back here.
                await RenderTagAsync("a", TagMode.StartTagAndEndTag, Content("Cadastrar novo produtor"), context =>
                {
                    var anchor = CreateTagHelper<AnchorTagHelper>();
                    context.Add(anchor);
                    anchor.Page = "/Produtores/Index";
                    context.AddTagHelperAttribute("asp-page", anchor.Page, HtmlAttributeValueStyle.DoubleQuotes);
                    // returnUrl matches no route parameter of the target page, so it is added to
                    // the query string; for id 42 it carries /Romaneios/Details/42 in URL-encoded
                    // form.
                    AddRouteValue(context, anchor.RouteValues, "returnUrl", $"/Romaneios/Details/{Model.Romaneio.Id}");
                });
                WriteLiteral("\n                </div>\n            </div>\n            <div>\n                ");
                await LabelAsync(m => m.NovoItem.Classificacao, NoContent);
                WriteLiteral("\n                ");
                // FixedOptions emits options without a value attribute, so the browser submits
                // each option's text, and the option helper compares that text with the current
                // value when choosing the selected option.
                await SelectAsync(m => m.NovoItem.Classificacao, FixedOptions("Extra", "Especial", "Comercial", "Miúda", "Graúda", "Refugo", "Semente"));
                WriteLiteral("\n                ");
                await ValidationMessageAsync(m => m.NovoItem.Classificacao);
                WriteLiteral("\n            </div>\n            <div>\n                ");
                await LabelAsync(m => m.NovoItem.TipoEmbalagem, NoContent);
                WriteLiteral("\n                ");
                await SelectAsync(m => m.NovoItem.TipoEmbalagem, FixedOptions("Saco 25 kg", "Saco 50 kg", "Big Bag", "Caixa", "Granel", "Outro"));
                WriteLiteral("\n            </div>\n            <div>\n                ");
                await LabelAsync(m => m.NovoItem.Quantidade, NoContent);
                WriteLiteral("\n                ");
                // Type number replaces the inferred type, and step 0.01 lets the browser accept
                // values with two decimals, such as 12.75.
                await InputAsync(m => m.NovoItem.Quantidade, "form-control", "number", HtmlAttribute("step", "0.01"));
                WriteLiteral("\n                ");
                await ValidationMessageAsync(m => m.NovoItem.Quantidade);
                WriteLiteral("\n            </div>\n            <div>\n                ");
                await LabelAsync(m => m.NovoItem.PesoUnitarioKg, NoContent);
                WriteLiteral("\n                ");
                await InputAsync(m => m.NovoItem.PesoUnitarioKg, "form-control", "number", HtmlAttribute("step", "0.01"));
                WriteLiteral("\n                ");
                await ValidationMessageAsync(m => m.NovoItem.PesoUnitarioKg);
                WriteLiteral("\n            </div>\n            <div>\n                ");
                await LabelAsync(m => m.NovoItem.ValorQuantidade, NoContent);
                WriteLiteral("\n                ");
                // A text input with inputmode decimal asks mobile browsers for a numeric keyboard,
                // and data-val false tells jQuery unobtrusive validation to skip this field.
                await InputAsync(m => m.NovoItem.ValorQuantidade, "form-control money-input js-money", "text", HtmlAttribute("inputmode", "decimal"), HtmlAttribute("data-val", "false"));
                WriteLiteral("\n            </div>\n        </div>\n        <div class=\"mt-3\">\n            ");
                await LabelAsync(m => m.NovoItem.Observacoes, NoContent);
                WriteLiteral("\n            ");
                await InputAsync(m => m.NovoItem.Observacoes, "form-control", null);
                WriteLiteral("\n        </div>\n        <div class=\"form-actions\">\n            <button type=\"submit\" class=\"btn btn-success\">Adicionar item</button>\n        </div>\n    ");
            }, context =>
            {
                // Posts to the AddItem handler with the current romaneio id in the action URL.
                var form = AddPostForm(context, "AddItem");
                AddRouteValue(context, form.RouteValues, "id", Model.Romaneio.Id.ToString());
            });
            WriteLiteral("\n</section>\n\n<section class=\"data-panel\">\n    <h2>Itens cadastrados</h2>\n");
    // Itens must be non-null; with zero items only the placeholder paragraph is written and the
    // table is never opened.
    if (Model.Romaneio.Itens.Count == 0)
    {
            WriteLiteral("        <p class=\"text-muted mb-0\">Nenhum item lançado ainda.</p>\n");
    }
    else
    {
            WriteLiteral(@"        <div class=""table-responsive"">
            <table class=""table table-hover align-middle"">
                <thead>
                    <tr>
                        <th>Lote</th>
                        <th>Produtor</th>
                        <th>Classificação</th>
                        <th>Embalagem</th>
                        <th class=""text-end"">Qtd.</th>
                        <th class=""text-end"">Peso unit.</th>
                        <th class=""text-end"">Peso total</th>
                        <th class=""text-end"">Valor/qtd.</th>
                        <th class=""text-end"">Valor total</th>
                        <th></th>
                    </tr>
                </thead>
                <tbody>
");
                    // Each row shows the item's own totals, PesoTotalKg and ValorTotal; nothing is
                    // recomputed here.
                    foreach (var item in Model.Romaneio.Itens)
                    {
            WriteLiteral("                    <tr>\n                        <td>");
                       Write(item.Lote);
            WriteLiteral("</td>\n                        <td>");
                       Write(item.Produtor);
            WriteLiteral("</td>\n                        <td>");
                       Write(item.Classificacao);
            WriteLiteral("</td>\n                        <td>");
                       Write(item.TipoEmbalagem);
            WriteLiteral("</td>\n                        <td class=\"text-end\">");
                                       Write(item.Quantidade.ToString("N2"));
            WriteLiteral("</td>\n                        <td class=\"text-end\">");
                                       Write(item.PesoUnitarioKg.ToString("N2"));
            WriteLiteral(" kg</td>\n                        <td class=\"text-end\">");
                                       Write(item.PesoTotalKg.ToString("N2"));
            WriteLiteral(" kg</td>\n                        <td class=\"text-end\">");
                                       Write(item.ValorQuantidade.ToString("C"));
            WriteLiteral("</td>\n                        <td class=\"text-end\">");
                                       Write(item.ValorTotal.ToString("C"));
            WriteLiteral("</td>\n                        <td class=\"text-end\">\n                            ");
                        // Each row gets its own small delete form, so removing one item posts only
                        // that item's ids.
                        await RenderTagAsync("form", TagMode.StartTagAndEndTag, Content("\n                                <button class=\"btn btn-sm btn-outline-danger\" type=\"submit\">Excluir</button>\n                            "), context =>
                        {
                            var form = AddPostForm(context, "DeleteItem");
                            AddRouteValue(context, form.RouteValues, "id", Model.Romaneio.Id.ToString());
                            // Both id and itemId go into the action URL; the lambda captures the
                            // loop variable, and it runs within RenderTagAsync before the loop
                            // moves on, so it always sees the current row's item.
                            AddRouteValue(context, form.RouteValues, "itemId", item.Id.ToString());
                            context.AddHtmlAttribute(HtmlAttribute("onsubmit", "return confirm('Excluir este item?');"));
                        });
            WriteLiteral("\n                        </td>\n                    </tr>\n");
                    }
            WriteLiteral("                </tbody>\n            </table>\n        </div>\n");
    }
            WriteLiteral("</section>\n\n");
    // Renders _ValidationScriptsPartial into the layout's Scripts section. The forms are
    // validated on the server, so the partial adds no client-side scripts.
    DefineSection("Scripts", async() => {
        WriteLiteral("\n    ");
// PartialAsync returns HTML content that Write emits without encoding it again; the section
// appears wherever the layout renders Scripts.
Write(await Html.PartialAsync("_ValidationScriptsPartial"));
        WriteLiteral("\n");
    }
    );
        }

        /// <summary>
        /// Renders one element: begin a scope, configure helpers and attributes, run them, write
        /// the output, end the scope. Calls may nest through childContent, and each nested call
        /// writes into its parent's buffer.
        /// </summary>
        private async Task RenderTagAsync(string tagName, TagMode tagMode, Func<Task> childContent, Action<TagHelperExecutionContext> configure)
        {
            // Each element gets a fresh id, formatted as 32 hex digits with no dashes, which keeps
            // every tag-helper scope distinct.
            var context = ScopeManager.Begin(tagName, tagMode, Guid.NewGuid().ToString("N"), childContent);
            // Configuration must come before RunAsync, because the runner processes only the
            // helpers and attributes already on the context.
            configure(context);
            await _tagHelperRunner.RunAsync(context);
            // When no helper set the body, SetOutputContentAsync runs childContent and uses what
            // it writes; helpers that produce their own content skip this step.
            if (!context.Output.IsContentModified)
            {
                await context.SetOutputContentAsync();
            }
            // Writes to the current writer, which is the enclosing scope's buffer when this
            // element is nested in another tag helper.
            Write(context.Output);
            // Closing last restores the parent scope, so the next sibling element starts from the
            // right writer.
            ScopeManager.End();
        }

        /// <summary>
        /// Wraps fixed text as child content; WriteLiteral does not encode it, so the text must
        /// already be valid HTML, as with the button markup in the delete forms.
        /// </summary>
        private Func<Task> Content(string text)
        {
            return () =>
            {
                WriteLiteral(text);
                return Task.CompletedTask;
            };
        }

        /// <summary>
        /// Builds a select body with one option per text, in the order given; called with no texts,
        /// it yields a select with no options.
        /// </summary>
        private Func<Task> FixedOptions(params string[] texts)
        {
            return async () =>
            {
                foreach (var text in texts)
                {
                    WriteLiteral("\n                    ");
                    // A null value means no value attribute, so the option's text is what the form
                    // submits.
                    await OptionAsync(null, Content(text));
                }
                WriteLiteral("\n                ");
            };
        }

        /// <summary>
        /// HtmlString marks the value as already encoded, so it is written as given inside double
        /// quotes; the single quotes in the confirm scripts therefore sit safely inside the
        /// attribute's quoting.
        /// </summary>
        private static TagHelperAttribute HtmlAttribute(string name, string value)
        {
            return new TagHelperAttribute(name, new HtmlString(value), HtmlAttributeValueStyle.DoubleQuotes);
        }

        /// <summary>
        /// Turns a lambda over DetailsModel into a ModelExpression whose name follows the member
        /// path; m =&gt; m.NovoItem.Lote yields NovoItem.Lote, which becomes the field name that
        /// model binding reads on post.
        /// </summary>
        private ModelExpression ModelFor<TValue>(Expression<Func<DetailsModel, TValue>> expression)
        {
            return ModelExpressionProvider.CreateModelExpression(ViewData, expression);
        }

        /// <summary>
        /// Attaches a FormTagHelper set to post to the given handler and returns it, so callers can
        /// add route values to its RouteValues.
        /// </summary>
        private FormTagHelper AddPostForm(TagHelperExecutionContext context, string pageHandler)
        {
            var form = CreateTagHelper<FormTagHelper>();
            context.Add(form);
            // Lets content that other helpers defer, such as hidden inputs, be written before the
            // closing form tag.
            context.Add(CreateTagHelper<RenderAtEndOfFormTagHelper>());
            // With method post, the FormTagHelper also adds the antiforgery hidden field by
            // default.
            form.Method = "post";
            context.AddTagHelperAttribute("method", form.Method, HtmlAttributeValueStyle.DoubleQuotes);
            form.PageHandler = pageHandler;
            context.AddTagHelperAttribute("asp-page-handler", form.PageHandler, HtmlAttributeValueStyle.DoubleQuotes);
            return form;
        }

        private static void AddRouteValue(TagHelperExecutionContext context, IDictionary<string, string> routeValues, string key, string value)
        {
            // Assigning by key overwrites an earlier value for the same key, so setting a route
            // value twice keeps only the last one.
            routeValues[key] = value;
            // Records the value as an asp-route attribute on the context alongside the route
            // dictionary entry.
            context.AddTagHelperAttribute("asp-route-" + key, routeValues[key], HtmlAttributeValueStyle.DoubleQuotes);
        }

        /// <summary>
        /// Label for a model member with the form-label class; pass NoContent to get text from
        /// metadata or Content to supply fixed text.
        /// </summary>
        private Task LabelAsync<TValue>(Expression<Func<DetailsModel, TValue>> expression, Func<Task> childContent)
        {
            return RenderTagAsync("label", TagMode.StartTagAndEndTag, childContent, context =>
            {
                var label = CreateTagHelper<LabelTagHelper>();
                context.Add(label);
                label.For = ModelFor(expression);
                context.AddTagHelperAttribute("asp-for", label.For, HtmlAttributeValueStyle.DoubleQuotes);
                context.AddHtmlAttribute(HtmlAttribute("class", "form-label"));
            });
        }

        /// <summary>
        /// Select bound to a model member with the form-select class; its options come only from
        /// childContent.
        /// </summary>
        private Task SelectAsync<TValue>(Expression<Func<DetailsModel, TValue>> expression, Func<Task> childContent)
        {
            return RenderTagAsync("select", TagMode.StartTagAndEndTag, childContent, context =>
            {
                var select = CreateTagHelper<SelectTagHelper>();
                context.Add(select);
                select.For = ModelFor(expression);
                context.AddTagHelperAttribute("asp-for", select.For, HtmlAttributeValueStyle.DoubleQuotes);
                context.AddHtmlAttribute(HtmlAttribute("class", "form-select"));
            });
        }

        /// <summary>
        /// Option element; a null value leaves out the value attribute, and an empty string still
        /// emits value with nothing in it.
        /// </summary>
        private Task OptionAsync(string value, Func<Task> childContent)
        {
            return RenderTagAsync("option", TagMode.StartTagAndEndTag, childContent, context =>
            {
                var option = CreateTagHelper<OptionTagHelper>();
                context.Add(option);
                // The null check is what separates options without a value attribute from the
                // empty placeholder option.
                if (value != null)
                {
                    option.Value = value;
                    context.AddTagHelperAttribute("value", option.Value, HtmlAttributeValueStyle.DoubleQuotes);
                }
            });
        }

        /// <summary>
        /// Validation span for one member, styled with text-danger; it always has an empty body and
        /// gets its text from ModelState.
        /// </summary>
        private Task ValidationMessageAsync<TValue>(Expression<Func<DetailsModel, TValue>> expression)
        {
            return RenderTagAsync("span", TagMode.StartTagAndEndTag, NoContent, context =>
            {
                var validationMessage = CreateTagHelper<ValidationMessageTagHelper>();
                context.Add(validationMessage);
                validationMessage.For = ModelFor(expression);
                context.AddTagHelperAttribute("asp-validation-for", validationMessage.For, HtmlAttributeValueStyle.DoubleQuotes);
                context.AddHtmlAttribute(HtmlAttribute("class", "text-danger"));
            });
        }

        /// <summary>
        /// Self-closing input bound to a model member; a null inputType lets the helper pick the
        /// type, and extraAttributes are appended as plain HTML after class and type.
        /// </summary>
        private Task InputAsync<TValue>(Expression<Func<DetailsModel, TValue>> expression, string cssClass, string inputType, params TagHelperAttribute[] extraAttributes)
        {
            return RenderTagAsync("input", TagMode.SelfClosing, NoContent, context =>
            {
                var input = CreateTagHelper<InputTagHelper>();
                context.Add(input);
                input.For = ModelFor(expression);
                context.AddTagHelperAttribute("asp-for", input.For, HtmlAttributeValueStyle.DoubleQuotes);
                context.AddHtmlAttribute(HtmlAttribute("class", cssClass));
                if (inputType != null)
                {
                    input.InputTypeName = inputType;
                    context.AddTagHelperAttribute("type", input.InputTypeName, HtmlAttributeValueStyle.DoubleQuotes);
                }
                // Extra attributes are added in the order given after the helper's own attributes.
                foreach (var attribute in extraAttributes)
                {
                    context.AddHtmlAttribute(attribute);
                }
            });
        }

        /// <summary>
        /// Filled in by dependency injection before ExecuteAsync runs; ModelFor depends on this
        /// provider, and default! only silences the nullable warning.
        /// </summary>
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.ViewFeatures.IModelExpressionProvider ModelExpressionProvider { get; private set; } = default!;
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.IUrlHelper Url { get; private set; } = default!;
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.IViewComponentHelper Component { get; private set; } = default!;
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.Rendering.IJsonHelper Json { get; private set; } = default!;
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.Rendering.IHtmlHelper<DetailsModel> Html { get; private set; } = default!;
        /// <summary>
        /// Casts the page context's view data to the DetailsModel-typed dictionary; it returns null
        /// when PageContext is null.
        /// </summary>
        public global::Microsoft.AspNetCore.Mvc.ViewFeatures.ViewDataDictionary<DetailsModel> ViewData
        {
            get => (global::Microsoft.AspNetCore.Mvc.ViewFeatures.ViewDataDictionary<DetailsModel>)PageContext?.ViewData;
        }

        /// <summary>
        /// Reads the model from ViewData, so it throws a NullReferenceException when no page
        /// context is set; ExecuteAsync and the helpers all read the model through this property.
        /// </summary>
        public DetailsModel Model => ViewData.Model;

    }
}
