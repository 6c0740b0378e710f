' Collects a description of the voting pages for inspection in stages, because the fetching inside
' the page runs asynchronously. Start installs a window.__oeProbe object and begins collecting.
' The caller polls StateScript until it reports 'done', reads the summary with ReadSummary, then
' pulls each fetched script by index with ReadScript, up to sourceCount. Every result is a JSON
' string that Unwrap turns back into plain text.
Imports System.Text.Json

Namespace Voting

    ''' <summary>投票画面まわりの構造（要素・スクリプト・グローバルの関数）を読み取る調査用スクリプト。</summary>
    Public Module VotePageProbeScript

        ''' <summary>調査の進み具合（'none'・'running'・'done'）を返す。</summary>
        Public Const StateScript As String =
            "(function(){var p=window.__oeProbe;return !p?'none':(p.done?'done':'running');})()"

        ''' <summary>集めた要素・スクリプト一覧・グローバルの要約を JSON 文字列で返す。</summary>
        Public Const ReadSummary As String =
            "(function(){var p=window.__oeProbe;if(!p)return '';" &
            "return JSON.stringify({path:p.path,title:p.title,scripts:p.scripts,elements:p.elements,globals:p.globals,sourceCount:p.sources.length});})()"

        ''' <summary>調査を始める。要素一覧とグローバルを集め、サイトのスクリプトを順に取得する。終わると done になる。</summary>
        Public Function Start(site As VoteSiteInfo) As String
            ' If a probe object already exists on this page, it returns 'running' without
            ' restarting. Only elements with an id or name, or buttons and links, are recorded, at
            ' most 3000. Their texts have whitespace collapsed, half- and full-width digits
            ' replaced by '#', and are cut to 30 characters; onclick is cut to 120. Scripts are
            ' fetched one after another, and a failed fetch is stored with empty text so the
            ' sources stay in list order. done is set after the last one.
            Return _
                "(function(origin){" &
                "if(location.origin!==origin)return 'wrongpage';" &
                "if(window.__oeProbe)return 'running';" &
                "var p=window.__oeProbe={done:false,path:location.pathname,title:document.title,scripts:[],sources:[],elements:[],globals:{}};" &
                "var cut=function(t){t=(t||'').replace(/\s+/g,' ').replace(/[0-9０-９]/g,'#').trim();return t.length>30?t.substring(0,30):t;};" &
                "document.querySelectorAll('input,button,select,textarea,a,form,table,div[id],span[id],ul[id]').forEach(function(e){" &
                "var tag=e.tagName.toLowerCase();var id=e.id||'';var name=e.getAttribute('name')||'';" &
                "if(!id&&!name&&tag!=='button'&&tag!=='a')return;" &
                "var o={t:tag,id:id,n:name,c:(typeof e.className==='string'?e.className:''),v:e.offsetParent!==null};" &
                "if(tag==='input'){o.ty=e.type||'';if(o.ty==='button'||o.ty==='submit')o.x=cut(e.value);o.ml=e.maxLength>0?e.maxLength:0;}" &
                "if(tag==='button'||tag==='a')o.x=cut(e.innerText);if(tag==='select')o.x=e.options.length+' options';" &
                "var oc=e.getAttribute('onclick');if(oc)o.oc=oc.length>120?oc.substring(0,120):oc;" &
                "if(p.elements.length<3000)p.elements.push(o);});" &
                "for(var k in window){try{if(/^(P[A-Z]\d{4}(Controller|View)?|com[A-Z][A-Za-z]*|[a-z][A-Za-z0-9]{1,5}(View|Controller))$/.test(k)&&window[k]&&typeof window[k]==='object'){var fns=[];for(var f in window[k]){if(typeof window[k][f]==='function')fns.push(f);}p.globals[k]=fns;}}catch(e){}}" &
                "var list=[];document.querySelectorAll('script[src]').forEach(function(s){var u=s.src;p.scripts.push(u);if(u.indexOf(origin+'/pc/static/js/')===0&&u.indexOf('/js/common/')<0&&!/(easeljs|tweenjs|movieclip|dash\.all|swfobject)/.test(u))list.push(u);});" &
                "var i=0;var next=function(){if(i>=list.length){p.done=true;return;}var u=list[i++];fetch(u,{credentials:'same-origin'}).then(function(r){return r.ok?r.text():'';}).then(function(t){p.sources.push({url:u,text:t});next();}).catch(function(){p.sources.push({url:u,text:''});next();});};next();return 'started';" &
                "})(" & VoteLoginScript.JsString(site.Origin) & ")"
        End Function

        ''' <summary>取得したスクリプトを1件ずつ JSON 文字列で返す。</summary>
        Public Function ReadScript(index As Integer) As String
            ' index is inserted as an integer literal. Past the end, or before Start, the script
            ' returns ''.
            Return $"(function(){{var p=window.__oeProbe;if(!p||!p.sources[{index}])return '';return JSON.stringify(p.sources[{index}]);}})()"
        End Function

        ''' <summary>返り値（JSON文字列）を普通の文字列に戻す。</summary>
        Public Function Unwrap(scriptResult As String) As String
            Return VoteLoginScript.ReadString(scriptResult)
        End Function

    End Module

End Namespace
