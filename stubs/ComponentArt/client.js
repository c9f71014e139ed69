// Client part of the ComponentArt Web.UI stand-in: CallBack posts the page's form with its
// parameters and shows the answer; TreeView expands nodes, loading children from ContentCallbackUrl.
var ComponentArt = {
  CallBack: function (clientId) {
    var el = document.getElementById(clientId);
    this.Callback = function () {
      var form = document.forms[0], data = new URLSearchParams(new FormData(form));
      data.append('Cart_CallBack', clientId);
      for (var i = 0; i < arguments.length; i++) data.append('Cart_Param', arguments[i]);
      var content = el.querySelector('.CallBackContent'), loading = el.querySelector('.LoadingPanel');
      if (loading) loading.style.display = '';
      var xhr = new XMLHttpRequest();
      xhr.open('POST', form.action);
      xhr.onload = function () {
        if (loading) loading.style.display = 'none';
        content.innerHTML = xhr.responseText;
      };
      xhr.send(data);
    };
  },
  Dialog: function (clientId) {
    var el = document.getElementById(clientId);
    this.Show = function () { el.style.display = ''; };
    this.Close = function () { el.style.display = 'none'; };
  },
  TreeView: function (clientId) {
    this.element = document.getElementById(clientId);
  },
  buildList: function (xml) {
    var ul = document.createElement('ul');
    for (var n = xml.firstElementChild; n; n = n.nextElementSibling) {
      var li = document.createElement('li'), html = '';
      li.setAttribute('data-id', n.getAttribute('ID') || '');
      li.className = n.getAttribute('CssClass') || '';
      if (n.getAttribute('ContentCallbackUrl')) li.setAttribute('data-src', n.getAttribute('ContentCallbackUrl'));
      if (n.firstElementChild || n.getAttribute('ContentCallbackUrl')) html += '<a class="expander" href="#">+</a> ';
      if (n.getAttribute('ShowCheckBox')) html += '<input type="checkbox" name="checker_p_' + li.getAttribute('data-id') + '" /> ';
      li.innerHTML = html + '<a class="node"></a>';
      li.lastChild.textContent = n.getAttribute('Text') || '';
      li.lastChild.href = n.getAttribute('NavigateUrl') || '#';
      if (n.firstElementChild) {
        var sub = ComponentArt.buildList(n);
        sub.style.display = 'none';
        li.appendChild(sub);
      }
      ul.appendChild(li);
    }
    return ul;
  }
};
document.addEventListener('click', function (e) {
  var a = e.target.closest ? e.target.closest('a.expander') : null;
  if (!a) return;
  e.preventDefault();
  var li = a.parentNode, ul = li.querySelector(':scope > ul');
  if (ul) {
    var open = ul.style.display === 'none';
    ul.style.display = open ? '' : 'none';
    a.textContent = open ? '-' : '+';
    return;
  }
  var src = li.getAttribute('data-src');
  if (!src) return;
  var xhr = new XMLHttpRequest();
  xhr.open('GET', src);
  xhr.onload = function () {
    li.removeAttribute('data-src');
    li.appendChild(ComponentArt.buildList(xhr.responseXML.documentElement));
    a.textContent = '-';
  };
  xhr.send();
});
