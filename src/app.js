// The pages' one shared script: builds each <form data-op> with an input per name in
// data-fields ("name", "name=default", "name:type"), posts it to remote.aspx?opcion=<data-op>
// and shows the answer as it comes back; a form with data-show (the welcome image) is sent on
// opening. Files go as application/octet-stream, as cargaMasiva reads them.
document.addEventListener('DOMContentLoaded', function () {
  document.querySelectorAll('form[data-op]').forEach(function (f) {
    var html = '<fieldset><legend>' + (f.title || f.dataset.op) + '</legend>';
    (f.dataset.fields || '').split(' ').filter(Boolean).forEach(function (d) {
      var m = d.match(/^([^:=]+)(?::([a-z]+))?(?:=(.*))?$/);
      html += '<label>' + m[1] + ' <input name="' + m[1] + '" type="' + (m[2] || 'text') + '" value="' + (m[3] || '') + '"></label> ';
    });
    f.innerHTML = html + '<button>' + f.dataset.op + '</button><pre></pre></fieldset>';
    f.onsubmit = function (e) {
      e.preventDefault();
      var datos = new FormData();
      new FormData(f).forEach(function (v, k) {
        datos.append(k, v instanceof File ? new File([v], v.name, { type: 'application/octet-stream' }) : v);
      });
      fetch('remote.aspx?opcion=' + f.dataset.op, { method: 'POST', body: datos, credentials: 'same-origin' })
        .then(function (r) { return r.text(); })
        .then(function (t) {
          f.querySelector('pre').textContent = t;
          var imagen = /bytes\s*:\s*'([^']*)'/.exec(t);
          if (f.dataset.show && imagen) document.getElementById(f.dataset.show).src = 'data:image;base64,' + imagen[1];
          if (f.dataset.next && /success\s*:\s*true/.test(t)) location.href = f.dataset.next;
        });
    };
    if (f.dataset.show) f.onsubmit(new Event('submit'));
  });
});
